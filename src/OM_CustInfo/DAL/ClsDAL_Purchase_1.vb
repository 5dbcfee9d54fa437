Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The older asset purchase screen OM_Purchase_1: the purchase store of clsDAL_Purchase, with the
''' defaults of a new purchase and the depreciation to date that only this screen asks for.
''' </summary>
Public Class ClsDAL_Purchase_1
    Inherits clsDAL_Purchase

    ''' <summary>
    ''' The price for the quantity and the date of purchase of account strAcctID as sent (a row
    ''' PriceForQty, DateOfPurchase, both "" when the branch has no such account).
    ''' </summary>
    Public Function FnPrice(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Return FnSelect(strUnqID, "SELECT IFNULL(MAX(PriceForQty), '') AS PriceForQty, IFNULL(MAX(DateOfPurchase), '') AS DateOfPurchase FROM " & TableName &
                          " WHERE BrID = @Br AND PrdID = @Prd AND AccountID = @Acct", "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
    End Function

    ''' <summary>
    ''' The depreciation of the account from strDateOfInstall to today (see FnDepreciation), never
    ''' more than its cost: a row DEPRE; "0" with DEPRE "" when the account is not stored.
    ''' </summary>
    Public Function Fndepre(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strDateOfInstall As String) As String()
        Dim drDep As DataRow = FnDepreciation(strUnqID, strBrID, strPrdID, strAcctID, strDateOfInstall, Date.Today.ToString("yyyy-MM-dd"), True)
        Dim dsOut As New DataSet
        dsOut.Tables.Add("Table").Columns.Add("DEPRE", GetType(String))
        dsOut.Tables(0).Rows.Add(If(drDep Is Nothing, "", drDep("DepreAmt")))
        Return DAComCon.FuncResult(If(drDep Is Nothing, "0", "-1"), objTdll.FnDSToXML(dsOut))
    End Function
End Class
End Namespace
