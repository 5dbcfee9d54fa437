Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The premises of a branch and their lease (OM_BranchDetl), one record per branch in SAM_tBranchDetl;
''' Approve "N" waiting for approval, "Y" approved. The screen's fetch and delete are the asset purchase
''' screen's code under the purchase members' names: they read the premises here, with the columns of an
''' asset purchase that code reads empty (the premises are no asset purchase). Delete answers as a
''' stored procedure's return code, as its caller reads it: "0" done, "-1" not.
''' </summary>
Public Class DAL_BranchDetl
    Inherits clsDAL_CustomerMaster
    Private Const PremTable As String = "SAM_tBranchDetl"
    Private Const AssetCols As String = "AssetDesc Category AssetSubCategory HardDiskCapacity RamCapacity Speed SellerCode AssetType InvoiceNo InvoiceDate " &
        "DateOfPurchase DateOfInstall Qty PriceForQty TotalPrice BasePrice CGSTAmount CGSTpercentage SGSTAmount SGSTpercentage UTGSTAmount UTGSTpercentage " &
        "IGSTAmount IGSTpercentage TDSAmount TDSpercentage OnNumberOf GuranteePeriod GuranteeExpDate ServiceProvider ProvForDepre PolicyNo DateOfInsurance " &
        "DateOfExpiry InsuCompaValue InsuranceValue PremiumPaid ClosureMode ClosureDate AddAcct SplRmk1 SplRmk2"

    ''' <summary>
    ''' Stores the premises and lease of branch strBrID, waiting for approval, in place of any not yet
    ''' approved: "-1" with an ERRMSG holding P006; "0" when the branch's premises are approved already.
    ''' </summary>
    Public Function FuncFAM_sConPurchase(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strBrName As String, ByVal strBrAddress As String,
                                         ByVal strLndLodName As String, ByVal strLPCertain As String, ByVal strLPOption As String, ByVal strRentInceYr As String,
                                         ByVal strRentIncePercent As String, ByVal strCarpet As String, ByVal strRentalDpt As String, ByVal strFrom As String,
                                         ByVal strTo As String, ByVal strRent As String, ByVal strMtc As String) As String()
        If Convert.ToString(objTxn.FuncExecScalar(strUnqID, "SELECT Approve FROM " & PremTable & " WHERE BrID = @Br", "@Br", strBrID)) = "Y" Then Return DAComCon.FuncResult("0")
        objTxn.FuncExecNonQuery(strUnqID, "INSERT OR REPLACE INTO " & PremTable & " (BrID, BrName, Braddress, LndLodName, LPCertain, LPOption, RentInceYr, RentIncePercent, Carpet, " &
                                   "RentalDpt, DLFrom, DLTo, Rent, Mtc, Approve) VALUES (@Br, @Name, @Addr, @Lord, @Cert, @Opt, @IncYr, @IncPct, @Carpet, @Dep, @From, @To, @Rent, @Mtc, 'N')",
                                   "@Br", strBrID, "@Name", strBrName, "@Addr", strBrAddress, "@Lord", strLndLodName, "@Cert", strLPCertain, "@Opt", strLPOption,
                                   "@IncYr", strRentInceYr, "@IncPct", strRentIncePercent, "@Carpet", strCarpet, "@Dep", strRentalDpt, "@From", strFrom, "@To", strTo,
                                   "@Rent", strRent, "@Mtc", strMtc)
        Return FnMsg("-1", "P006", "Process")
    End Function

    ''' <summary>
    ''' Approves the waiting premises of branch strBrID: "-1"; "0" when none wait.
    ''' </summary>
    Public Function FuncFAM_sPurchaseAPP(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & PremTable & " SET Approve = 'Y' WHERE BrID = @Br AND Approve = 'N'", "@Br", strBrID)
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' The premises of branch strBrID with AcctStat ("O" waiting, "L" approved) and the asset purchase
    ''' columns the screen's fetch reads, empty; "0" when the branch has none. The product and account
    ''' of a purchase are not part of the premises' key.
    ''' </summary>
    Public Function FuncFAM_sSELPurchase(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strOverride As String) As String()
        Return FnFetch(strUnqID, "SELECT *, CASE Approve WHEN 'Y' THEN 'L' ELSE 'O' END AS AcctStat, '' AS " & AssetCols.Replace(" ", ", '' AS ") &
                        " FROM " & PremTable & " WHERE BrID = @Br", "@Br", strBrID)
    End Function

    ''' <summary>
    ''' The premises of branch strBrID with their Approve; "0" when the branch has none.
    ''' </summary>
    Public Function FuncFAM_sSELPurchase1(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strOverride As String) As String()
        Return FnFetch(strUnqID, "SELECT * FROM " & PremTable & " WHERE BrID = @Br", "@Br", strBrID)
    End Function

    ''' <summary>
    ''' Deletes the premises of branch strBrID that are not approved: "0" when deleted, "-1" when there
    ''' were none.
    ''' </summary>
    Public Function FnDeleteVendor(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & PremTable & " WHERE BrID = @Br AND Approve <> 'Y'", "@Br", strBrID)
        Return DAComCon.FuncResult(If(intRows > 0, "0", "-1"))
    End Function

    ''' <summary>
    ''' GuranteeExpDate: strDateOfInstall plus strGuranteePeriod months ("" when either is not a date or
    ''' a number).
    ''' </summary>
    Public Function FnGetDescFld1(ByVal strUnqID As String, ByVal strDateOfInstall As String, ByVal strGuranteePeriod As String) As String()
        Return FnFetch(strUnqID, "SELECT IFNULL(date(@Dt, '+' || CAST(@Months AS INTEGER) || ' months'), '') AS GuranteeExpDate", "@Dt", strDateOfInstall, "@Months", strGuranteePeriod)
    End Function

    ''' <summary>
    ''' The name of branch strBrID (BrName) with strSellerCode as SellerCode; "0" for an unknown branch.
    ''' </summary>
    Public Function FnGetDesc(ByVal strUnqID As String, ByVal strBrID As String, ByVal strSellerCode As String) As String()
        Return FnFetch(strUnqID, "SELECT BrName, @Seller AS SellerCode FROM SAM_tBrMst WHERE BrID = @Br", "@Br", strBrID, "@Seller", strSellerCode)
    End Function
End Class
End Namespace
