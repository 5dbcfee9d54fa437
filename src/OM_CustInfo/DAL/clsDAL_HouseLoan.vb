Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' An employee's housing loan (OM_HouseLoan) in SAM_tEmpLoan, under the screen's own column names.
''' </summary>
Public Class clsDAL_HouseLoan
    Inherits clsDAL_EmpLoan

    ''' <summary>
    ''' Keeps the screen's values as a change of loan strLoanID waiting for approval.
    ''' </summary>
    Public Function FnUpdateHBL(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strLoanID As String, ByVal strXML As String) As String()
        Return FnChange(strUnqID, strEmpNo, strLoanID, strXML)
    End Function

    ''' <summary>
    ''' "-1" with the approved loan (LoanID, LoanType, LoanAmount, BalAmount, TotInstall, CurInstall,
    ''' InsAmount, RestInsAmt, StartDt, EndDt, TransDt), or "0" when there is none or it waits.
    ''' </summary>
    Public Function FnFetchHBLLoanDetl(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strLoanID As String) As String()
        Return FnFetchApproved(strUnqID, strEmpNo, strLoanID)
    End Function

    ''' <summary>
    ''' Approves what of loan strLoanID waits, as it was stored; "0" when nothing waits.
    ''' </summary>
    Public Function FnAppHBLMst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpNo As String, ByVal strLoanID As String) As String()
        Return FnApproveWaiting(strUnqID, strEmpNo, strLoanID)
    End Function
End Class
End Namespace
