Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The branch master screen (OM_BrMaster): a branch and its payroll allowance limits in SAM_tBrMst.
''' The screen's TBLCONTROL names four columns its own way: BranchId is BrID, Branch BrName, BrCode
''' AlterBrID, BrCatg Category; the others bear the table's names. The customer-master members the
''' screen's copied code calls come from clsDAL_CustomerMaster.
''' </summary>
Public Class clsDAL_BrMaster
    Inherits clsDAL_CustomerMaster
    Private Const BrTable As String = "SAM_tBrMst"
    Private Shared ReadOnly arrScreenNames(,) As String = {{"BranchId", "BrID"}, {"Branch", "BrName"}, {"BrCode", "AlterBrID"}, {"BrCatg", "Category"}}

    ''' <summary>
    ''' The TBLCONTROL row of the screen XML under the table's column names, BrID strBrID.
    ''' </summary>
    Private Function FnBranchRow(ByVal strXML As String, ByVal strBrID As String) As DataRow
        Dim drBr As DataRow = FnScreenRow(strXML, "TBLCONTROL")
        For intCol As Integer = 0 To arrScreenNames.GetUpperBound(0)
            If drBr.Table.Columns.Contains(arrScreenNames(intCol, 0)) Then drBr.Table.Columns(arrScreenNames(intCol, 0)).ColumnName = arrScreenNames(intCol, 1)
        Next
        drBr("BrID") = strBrID
        Return drBr
    End Function

    ''' <summary>
    ''' Stores the new branch strBrID (the number the sequence BranID showed on the new screen, which
    ''' it takes). Answers "0" when stored, as the screen reads it, "1" when the id is empty or taken.
    ''' </summary>
    Public Function FnInsBrMst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strXML As String) As String()
        If strBrID = "" OrElse CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & BrTable & " WHERE BrID = @Br", "@Br", strBrID)) > 0 Then
            Return DAComCon.FuncResult("1")
        End If
        FnTakeNumber(strUnqID, strBrID, "", "BranID")
        objTxn.FuncInsertRow(strUnqID, BrTable, FnBranchRow(strXML, strBrID))
        Return DAComCon.FuncResult("0")
    End Function

    ''' <summary>
    ''' Changes the stored branch strBrID to the screen's values: "-1"; "0" when it is not stored.
    ''' </summary>
    Public Function FnUpdateBrMst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strXML As String) As String()
        Return DAComCon.FuncResult(If(objTxn.FuncUpdateRow(strUnqID, BrTable, FnBranchRow(strXML, strBrID), "BrID") > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' The branch strBrID with its allowance limits; "0" when it is not stored.
    ''' </summary>
    Public Function FnFetchBrMst(ByVal strUnqID As String, ByVal strBrID As String) As String()
        Return FnFetch(strUnqID, "SELECT * FROM " & BrTable & " WHERE BrID = @Br", "@Br", strBrID)
    End Function
End Class
End Namespace
