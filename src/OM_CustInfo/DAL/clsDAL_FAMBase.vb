Imports System.Globalization
Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' What the fixed asset DAL classes share, over the answers and screen XML helpers of the customer
''' master they inherit: the message answer of a save, the guarantee expiry date, and the
''' depreciation of an asset account. Purchases are kept in
''' FAM_tMasterCreation, depreciations in FAM_tDepreciation; dates are yyyy-MM-dd.
''' </summary>
Public MustInherit Class clsDAL_FAMBase
    Inherits clsDAL_CustomerMaster

    ''' <summary>
    ''' strStatus with an ERRMSG holding message strMsgID, its {0} filled with strParam.
    ''' </summary>
    Protected Function FnMsgAnswer(ByVal strStatus As String, ByVal strMsgID As String, Optional ByVal strParam As String = "") As String()
        Return FnMsg(strStatus, strMsgID, If(strStatus = "-1", "Process", "VALIDATION"), strParam)
    End Function

    ''' <summary>
    ''' The guarantee expiry date: strDateOfInstall plus strGuranteePeriod months, in a row
    ''' GuranteeExpDate ("" when either is not a date or a number of months).
    ''' </summary>
    Public Function FnGetDescFld1(ByVal strUnqID As String, ByVal strDateOfInstall As String, ByVal strGuranteePeriod As String) As String()
        Return FnSelect(strUnqID, "SELECT IFNULL(date(@Dt, '+' || @Months || ' months'), '') AS GuranteeExpDate", "@Dt", strDateOfInstall, "@Months", strGuranteePeriod)
    End Function

    ''' <summary>
    ''' The name of branch strBrID (BrName) with the seller code given (SellerCode); "0" when the
    ''' branch is not in the branch master.
    ''' </summary>
    Public Function FnGetDesc(ByVal strUnqID As String, ByVal strBrID As String, ByVal strSellerCode As String) As String()
        Return FnSelect(strUnqID, "SELECT BrName, @Seller AS SellerCode FROM SAM_tBrMst WHERE BrID = @Br", "@Seller", strSellerCode, "@Br", strBrID)
    End Function

    ''' <summary>
    ''' "0" with a row (ERRORNO V017, VALUE the account) for each depreciation of the asset account
    ''' that waits for approval; "-1" when none does.
    ''' </summary>
    Public Overrides Function FnCusChkBOChildApproval(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnsDt As String) As String()
        Dim arrRes() As String = FnSelect(strUnqID, "SELECT 'V017' AS ERRORNO, AcctID AS VALUE FROM FAM_tDepreciation WHERE BrID = @Br AND PrdID = @Prd AND AcctID = @Acct AND Approve = 'N'",
                                            "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
        arrRes(0) = If(arrRes(0) = "-1", "0", "-1")
        Return arrRes
    End Function

    ''' <summary>
    ''' The depreciation of the asset account for the days from strFromDt (or its DateOfInstall,
    ''' DateOfPurchase when it has none, when later) to strToDt, both counted: straight-line at its
    ''' ProvForDepre per cent a year of its cost TotalPrice, rounded to 0.01 and never more than
    ''' the open value (the cost with blnCapAtCost). A row Cost, Rate, OpenValue (the cost less the depreciation approved so far), Days and
    ''' DepreAmt; Nothing when the account is not stored.
    ''' </summary>
    Protected Function FnDepreciation(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                      ByVal strFromDt As String, ByVal strToDt As String, Optional ByVal blnCapAtCost As Boolean = False) As DataRow
        Dim dtDep As DataTable = objTxn.FuncGetDataSet(strUnqID,
            "SELECT m.TotalPrice AS Cost, m.ProvForDepre AS Rate," &
            " IFNULL(CAST(m.TotalPrice AS REAL), 0) - IFNULL((SELECT SUM(CAST(d.DepreAmt AS REAL)) FROM FAM_tDepreciation d" &
            "  WHERE d.BrID = m.BrID AND d.PrdID = m.PrdID AND d.AcctID = m.AccountID AND d.Approve = 'Y'), 0) AS OpenValue," &
            " MAX(0, CAST(julianday(@To) - julianday(MAX(@From, IFNULL(NULLIF(m.DateOfInstall, ''), m.DateOfPurchase))) AS INTEGER) + 1) AS Days" &
            " FROM FAM_tMasterCreation m WHERE m.BrID = @Br AND m.PrdID = @Prd AND m.AccountID = @Acct",
            "@To", strToDt, "@From", strFromDt, "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID).Tables(0)
        If dtDep.Rows.Count = 0 Then Return Nothing
        Dim drDep As DataRow = dtDep.Rows(0)
        drDep("OpenValue") = Math.Round(FnNum(drDep("OpenValue")), 2).ToString(CultureInfo.InvariantCulture)
        Dim decAmt As Decimal = Math.Round(FnNum(drDep("Cost")) * FnNum(drDep("Rate")) / 100D * FnNum(drDep("Days")) / 365D, 2, MidpointRounding.AwayFromZero)
        dtDep.Columns.Add("DepreAmt", GetType(String))
        drDep("DepreAmt") = Math.Max(0D, Math.Min(decAmt, FnNum(If(blnCapAtCost, drDep("Cost"), drDep("OpenValue"))))).ToString(CultureInfo.InvariantCulture)
        Return drDep
    End Function
End Class
End Namespace
