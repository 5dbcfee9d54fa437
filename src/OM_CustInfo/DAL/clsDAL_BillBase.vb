Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' What the pay bill DAL classes share (OM_Billupdation on the monthly bill PAY_tSalary,
''' OM_SuplBillupdation on the supplementary bill PAY_tSuplBill): an employee's bill of a month, entered
''' or changed until the month's pay of the branch is posted to the accounts.
''' </summary>
Public MustInherit Class clsDAL_BillBase
    Inherits clsDAL_PaySheet
    Private ReadOnly strTable As String

    Protected Sub New(ByVal strBillTable As String)
        strTable = strBillTable
    End Sub

    ''' <summary>
    ''' Stores the bill of the screen XML as the new bill of employee strEmpNo of branch strBrID for
    ''' month strMonth of strYear (FnSaveSheet): "-1"; "0" when he has one, is not an employee of the branch, or the
    ''' month is posted.
    ''' </summary>
    Public Function FnInsPayMst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpNo As String, ByVal strYear As String, ByVal strMonth As String, ByVal strXML As String) As String()
        Return FnSaveSheet(strUnqID, strTable, strBrID, strEmpNo, strYear, strMonth, strXML, True)
    End Function

    ''' <summary>
    ''' Changes the stored bill to the figures of the screen XML (FnSaveSheet; figures the screen lacks
    ''' stay): "-1"; "0" when the branch has none or the month is posted.
    ''' </summary>
    Public Function FnUpdatePayMst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpNo As String, ByVal strYear As String, ByVal strMonth As String, ByVal strXML As String) As String()
        Return FnSaveSheet(strUnqID, strTable, strBrID, strEmpNo, strYear, strMonth, strXML, False)
    End Function

    ''' <summary>
    ''' The bill of employee strEmpNo of branch strBrID for month strMonth of strYear (its columns:
    ''' HBAAccu, HO_Remarks, BR_Remarks for the screen's HBAInt, HORmrk, BRRmrk); "0" when there is none.
    ''' </summary>
    Public Function FnFetchPayDetl(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpNo As String, ByVal strYear As String, ByVal strMonth As String) As String()
        Return FnFetch(strUnqID, "SELECT * FROM " & strTable & SheetWhere & " AND BranchID = @Br", "@Emp", strEmpNo, "@Yr", strYear, "@Mon", strMonth, "@Br", strBrID)
    End Function
End Class
End Namespace
