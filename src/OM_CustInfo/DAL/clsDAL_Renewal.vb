Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' Renewals of a holding: FAM_tRenewal keeps one per account renewed (BrID, PrdID, AccountID)
''' with the new account (NewAcctID, numbered from the sequence named by the product, per branch),
''' the holding's quantity, price and total, the quantity and amount transferred (RenewalQty,
''' RenevalAmt) and the value date; Approve "N" while it waits for approval, "Y" once approved.
''' The holdings are the accounts of INT_tAcctMst (BrID, PrdID, AcctID, with Qty, PriceForQty,
''' TotalPrice, ValueDt); the approval opens the new account with the transferred quantity and
''' amount and marks the old one as renewed into it. The acts that the screen reads inverted
''' (reject, delete) answer "1" when done and "-1" when there was nothing to act on.
''' </summary>
Public Class clsDAL_Renewal
    Inherits clsDAL_InvestBase
    Private Const KeyWhere As String = " WHERE BrID = @Br AND PrdID = @Prd AND AccountID = @Acct"

    ''' <summary>
    ''' The renewal of the account, always one row (Found "1" or "0"; the other columns empty when
    ''' there is none), "-1" when there is one, else "0".
    ''' </summary>
    Private Function FnRenewal(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAccountID As String) As String()
        Dim strCols As String = String.Join(", ", "Approve, NewAcctID, Qty, PriceForQty, TotalPrice, RenewalQty, RenevalAmt, ValueDt".Split(","c).Select(Function(c) "COALESCE(r." & c.Trim() & ", '') AS " & c.Trim()))
        Return FnOneRow(strUnqID, "SELECT r.AccountID IS NOT NULL AS Found, " & strCols & " FROM (SELECT 1) LEFT JOIN FAM_tRenewal r ON r.BrID = @Br AND r.PrdID = @Prd AND r.AccountID = @Acct",
                        "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAccountID)
    End Function

    ''' <summary>
    ''' The holding of the account (Qty, PriceForQty, TotalPrice), always one row, empty values and
    ''' "0" when the account is not in INT_tAcctMst.
    ''' </summary>
    Public Function FuncFAM_sSelRenewalDetails(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAccountID As String, ByVal strAllowOverride As String) As String()
        Return FnOneRow(strUnqID, "SELECT a.AcctID IS NOT NULL AS Found, COALESCE(a.Qty, '') AS Qty, COALESCE(a.PriceForQty, '') AS PriceForQty, COALESCE(a.TotalPrice, '') AS TotalPrice " &
                        "FROM (SELECT 1) LEFT JOIN INT_tAcctMst a ON a.BrID = @Br AND a.PrdID = @Prd AND a.AcctID = @Acct", "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAccountID)
    End Function

    ''' <summary>
    ''' The renewal of the account as a change or view loads it: Approve, NewAcctID, Qty,
    ''' PriceForQty, TotalPrice, RenewalQty, RenevalAmt, ValueDt (one row, see FnRenewal).
    ''' </summary>
    Public Function FuncFAM_sMODRenewal(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAccountID As String, ByVal strAllowOverride As String) As String()
        Return FnRenewal(strUnqID, strBrID, strPrdID, strAccountID)
    End Function

    ''' <summary>
    ''' The renewal's Approve before a delete (one row, see FnRenewal).
    ''' </summary>
    Public Function FuncFAM_sRenewaldeleteCheck(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAccountID As String, ByVal strAllowOverride As String) As String()
        Return FnRenewal(strUnqID, strBrID, strPrdID, strAccountID)
    End Function

    ''' <summary>
    ''' Stores a new renewal, waiting for approval, and takes the new account's number in the
    ''' product's sequence: "-1" with P006; "0" with V023 when the account has a renewal already or
    ''' the new account number is taken (an account of the product, or another renewal's).
    ''' </summary>
    Public Function FuncFAM_sRenewalDetailsCON(ByVal strUnqID As String, ByVal strBrID As String, ByVal strXML As String, ByVal strPrdID As String, ByVal strAccountID As String,
                                               ByVal strNewAcctID As String, ByVal strQty As String, ByVal strPriceForQty As String, ByVal strTotalPrice As String, ByVal strTransferQty As String,
                                               ByVal strTransferAmt As String, ByVal strValueDt As String, ByVal strAllowOverride As String, ByVal strLang As String, ByVal strDepNat As String,
                                               ByVal strCrtdBy As String, ByVal strCrtdDt As String, ByVal strOprtn As String) As String()
        If FnRenewal(strUnqID, strBrID, strPrdID, strAccountID)(0) = "-1" Then Return FnMsg("0", "V023", "VALIDATION", "AccountID")
        Dim objTaken As Object = objTxn.FuncExecScalar(strUnqID, "SELECT (SELECT COUNT(*) FROM INT_tAcctMst WHERE BrID = @Br AND PrdID = @Prd AND AcctID = @New) + " &
                                                       "(SELECT COUNT(*) FROM FAM_tRenewal WHERE BrID = @Br AND PrdID = @Prd AND NewAcctID = @New)", "@Br", strBrID, "@Prd", strPrdID, "@New", strNewAcctID)
        If CLng(objTaken) > 0 Then Return FnMsg("0", "V023", "VALIDATION", "NewAcctId")
        Dim drEnt As DataRow = FnXMLRow(strXML, "ENTITY")
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO FAM_tRenewal (BrID, PrdID, AccountID, NewAcctID, Qty, PriceForQty, TotalPrice, RenewalQty, RenevalAmt, ValueDt, Approve, CrtdBy, CrtdDt) " &
                                "VALUES (@Br, @Prd, @Acct, @New, @Qty, @Price, @Total, @TQty, @TAmt, @Dt, 'N', @By, @On)", "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAccountID,
                                "@New", strNewAcctID, "@Qty", strQty, "@Price", strPriceForQty, "@Total", strTotalPrice, "@TQty", strTransferQty, "@TAmt", strTransferAmt, "@Dt", strValueDt,
                                "@By", strCrtdBy, "@On", drEnt("evDateTime"))
        FnTakeNumber(strUnqID, strNewAcctID, "", strPrdID, strBrID)
        Return FnMsg("-1", "P006", "PROCESS")
    End Function

    ''' <summary>
    ''' Writes a change to the account's waiting renewal: "-1", or "0" when none waits.
    ''' </summary>
    Public Function FuncFAM_sRenewalDetailsMODUPD(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAccountID As String, ByVal strNewAcctID As String,
                                                  ByVal strQty As String, ByVal strPriceForQty As String, ByVal strTotalPrice As String, ByVal strTransferQty As String,
                                                  ByVal strTransferAmt As String, ByVal strValueDt As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
        Dim drEnt As DataRow = FnXMLRow(strXML, "ENTITY")
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "UPDATE FAM_tRenewal SET Qty = @Qty, PriceForQty = @Price, TotalPrice = @Total, RenewalQty = @TQty, RenevalAmt = @TAmt, " &
                                                         "ValueDt = @Dt, LstModBy = @By, LstModDt = @On" & KeyWhere & " AND Approve = 'N'", "@Qty", strQty, "@Price", strPriceForQty,
                                                         "@Total", strTotalPrice, "@TQty", strTransferQty, "@TAmt", strTransferAmt, "@Dt", strValueDt, "@By", drEnt("evUsrId"),
                                                         "@On", drEnt("evDateTime"), "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAccountID)
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' The renewal itself, on approval of the waiting renewal of the request's account (FAM_tRenewal
    ''' of strXML): the new account NewAcctID of the branch and product is opened in INT_tAcctMst
    ''' with the transferred quantity (RenewalQty) and amount (RenevalAmt), the price and the value
    ''' date; the old account, where it is one, is marked renewed into it; the renewal is approved.
    ''' "-1", or "0" when no renewal of the account waits. The other arguments are the screen's and
    ''' not read.
    ''' </summary>
    Public Function FuncFAM_sRenevalAPP(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strNewAcctID As String,
                                        ByVal strNoOfMonths As String, ByVal strInstNum As String, ByVal strLstSchedDate As String, ByVal strMatDate As String, ByVal strRenewalPrd As String,
                                        ByVal strRenwlQty As String, ByVal strPriceForQty As String, ByVal strTotPrice As String, ByVal strFromDate As String, ByVal strToDate As String,
                                        ByVal strValueDt As String, ByVal strTransferAmt As String, ByVal strDepNat As String, ByVal strDepMat As String, ByVal strTranAmt As String,
                                        ByVal strIntrDt As String, ByVal strAllowOverride As String, ByVal strEntries As String, ByVal strAccFlag As String, ByVal strOprtn As String,
                                        ByVal strExtra As String) As String()
        Dim drEnt As DataRow = FnXMLRow(strXML, "ENTITY")
        Dim arrKey() As Object = {"@Br", strBrID, "@Prd", strPrdID, "@Acct", FnXMLRow(strXML, "FAM_tRenewal")("AccountID")}
        Dim dsRen As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT AccountID, NewAcctID, PriceForQty, RenewalQty, RenevalAmt, ValueDt FROM FAM_tRenewal" & KeyWhere & " AND Approve = 'N'", arrKey)
        If dsRen.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("0")
        Dim drRen As DataRow = dsRen.Tables(0).Rows(0)
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO INT_tAcctMst (BrID, PrdID, AcctID, Qty, PriceForQty, TotalPrice, ValueDt, RenewedFrom) VALUES (@Br, @Prd, @New, @Qty, @Price, @Amt, @Dt, @Acct)",
                                arrKey.Concat({"@New", drRen("NewAcctID"), "@Qty", drRen("RenewalQty"), "@Price", drRen("PriceForQty"), "@Amt", drRen("RenevalAmt"), "@Dt", drRen("ValueDt")}).ToArray())
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE INT_tAcctMst SET RenewedTo = @New WHERE BrID = @Br AND PrdID = @Prd AND AcctID = @Acct", arrKey.Concat({"@New", drRen("NewAcctID")}).ToArray())
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE FAM_tRenewal SET Approve = 'Y', LstApprvdBy = @By, LstApprvdDt = @On" & KeyWhere, arrKey.Concat({"@By", drEnt("evUsrId"), "@On", drEnt("evDateTime")}).ToArray())
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Rejects the waiting renewal into new account strNewAcctID: it is removed.
    ''' </summary>
    Public Function FnRejectRenewal(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strNewAcctID As String, ByVal strXML As String) As String()
        Return FnActed(objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM FAM_tRenewal WHERE BrID = @Br AND PrdID = @Prd AND NewAcctID = @New AND Approve = 'N'",
                                               "@Br", strBrID, "@Prd", strPrdID, "@New", strNewAcctID))
    End Function

    ''' <summary>
    ''' Deletes the account's renewal.
    ''' </summary>
    Public Function FnDeleteRenewal(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAccountID As String) As String()
        Return FnActed(objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM FAM_tRenewal" & KeyWhere, "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAccountID))
    End Function

    ''' <summary>
    ''' The branch's name (BrName) with strSellerCode as SellerCode; "0" for an unknown branch.
    ''' </summary>
    Public Overloads Function FnGetDesc(ByVal strUnqID As String, ByVal strBrID As String, ByVal strSellerCode As String) As String()
        Return FnSelect(strUnqID, "SELECT BrName, @Seller AS SellerCode FROM SAM_tBrMst WHERE BrID = @Br", "@Br", strBrID, "@Seller", strSellerCode)
    End Function
End Class
End Namespace
