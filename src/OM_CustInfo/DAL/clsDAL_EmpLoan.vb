Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' What the loan DAL classes share (OM_HouseLoan, OM_LoanMaster): an employee's loans in
''' SAM_tEmpLoan, one per LoanID, numbered from the sequence "HBL" that both screens draw on; an
''' employee has at most one loan of a LoanType. The monthly instalment is InsAmount, what is still
''' owed BalAmount.
''' </summary>
Public MustInherit Class clsDAL_EmpLoan
    Inherits clsDAL_EmpDeduction

    ''' <summary>
    ''' arrMap: the screen's column, then the column of SAM_tEmpLoan that holds its value.
    ''' </summary>
    Protected Sub New(Optional ByVal arrMap(,) As String = Nothing)
        MyBase.New("SAM_tEmpLoan", "LoanID", "HBL", "", arrMap)
    End Sub

    ''' <summary>
    ''' Stores the screen's loan as new and waiting for approval; "0" for an unknown employee.
    ''' </summary>
    Public Function FnInsLoanMst(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strLoanID As String, ByVal strXML As String) As String()
        Return FnInsertNew(strUnqID, strEmpNo, strXML)
    End Function

    ''' <summary>
    ''' "-1" with DataSet XML whose first cell is "Y" when the employee has a loan of strLoanType
    ''' already (approved or waiting), else "N".
    ''' </summary>
    Public Function Fnloanvalid(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strLoanType As String) As String()
        Dim dsHas As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT CASE WHEN EXISTS (SELECT 1 FROM " & TableName & " WHERE EmpNo = @Emp AND LoanType = @Type) THEN 'Y' ELSE 'N' END AS LoanExists",
                                                     "@Emp", strEmpNo, "@Type", strLoanType)
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsHas))
    End Function

    ''' <summary>
    ''' The loan screens' reject (strRtrnMsg "R"): drops what of the screen's loan waits for approval,
    ''' "-1" when something was dropped. Other calls are the customer master's.
    ''' </summary>
    Public Overrides Function FuncCUS_sUPDCusMst(ByVal strUnqID As String, ByVal strXML As String, ByVal AllowOverride As Object, ByVal strRtrnMsg As String,
                                                 ByVal strRtrnPrcd As String, ByVal strOprtn As String, Optional ByVal strCaption As String = "") As String()
        If strRtrnMsg <> "R" Then Return MyBase.FuncCUS_sUPDCusMst(strUnqID, strXML, AllowOverride, strRtrnMsg, strRtrnPrcd, strOprtn, strCaption)
        Dim drRow As DataRow = FnRow(strXML)
        Return FnDropWaiting(strUnqID, drRow("EmpNo"), drRow("LoanID"))
    End Function
End Class
End Namespace
