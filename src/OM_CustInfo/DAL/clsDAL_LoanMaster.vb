Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' An employee's loan of any type (OM_LoanMaster) in SAM_tEmpLoan, whose columns the screen names
''' LnType, LnAmt, Outstd (balance), TotIns, FrstIns (the instalment), RstIns, StrDt and CurIns.
''' </summary>
Public Class clsDAL_LoanMaster
    Inherits clsDAL_EmpLoan

    Public Sub New()
        MyBase.New(New String(,) {{"LnType", "LoanType"}, {"LnAmt", "LoanAmount"}, {"Outstd", "BalAmount"}, {"TotIns", "TotInstall"},
                                  {"FrstIns", "InsAmount"}, {"RstIns", "RestInsAmt"}, {"StrDt", "StartDt"}, {"CurIns", "CurInstall"}})
    End Sub

    ''' <summary>
    ''' Keeps the screen's values as a change of loan strLoanID waiting for approval.
    ''' </summary>
    Public Function FnUpdateLoanMst(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strLoanID As String, ByVal strXML As String) As String()
        Return FnChange(strUnqID, strEmpNo, strLoanID, strXML)
    End Function

    ''' <summary>
    ''' "-1" with the approved loan under the screen's names (LnType, LnAmt, Outstd, RtInt, TotIns,
    ''' FrstIns, RstIns, FrstInt, StrDt, EndDt, CurIns, TransDt), or "0" when there is none or it waits.
    ''' </summary>
    Public Function FnFetchLoanDetl(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strLoanID As String) As String()
        Return FnFetchApproved(strUnqID, strEmpNo, strLoanID)
    End Function

    ''' <summary>
    ''' Approves what of loan strLoanID waits, as it was stored; "0" when nothing waits.
    ''' </summary>
    Public Function FnAppLoanMst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpNo As String, ByVal strLoanID As String) As String()
        Return FnApproveWaiting(strUnqID, strEmpNo, strLoanID)
    End Function
End Class
End Namespace
