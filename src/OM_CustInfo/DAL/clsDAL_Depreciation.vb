Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The depreciation of an approved asset account for a period FromDt to Todt (OM_Depreciation), in
''' FAM_tDepreciation. A period is recorded as waiting (Approve "N", with the menu it waits on) when
''' it is saved; its approval computes the amount (see FnDepreciation) and marks it "Y", and
''' clsAutoRenewal.FnFAMPostingDEP posts it. A period that overlaps one recorded is refused.
''' </summary>
Public Class clsDAL_Depreciation
    Inherits clsDAL_FAMBase
    Private Const DepWhere As String = " WHERE BrID = @Br AND PrdID = @Prd AND AcctID = @Acct"

    ''' <summary>
    ''' The check of a new period, which records it as waiting: "-1" with P006; "0" with V025 when the
    ''' account is not an approved purchase, with V023 when the period overlaps a depreciation of
    ''' the account approved or waiting.
    ''' </summary>
    Public Function FnFAMProfitExists1(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strFromDt As String, ByVal strToDt As String) As String()
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM FAM_tMasterCreation WHERE BrID = @Br AND PrdID = @Prd AND AccountID = @Acct AND Approve IN ('Y', 'M')",
                                     "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)) = 0 Then Return FnMsgAnswer("0", "V025", "Account " & strAcctID)
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM FAM_tDepreciation" & DepWhere & " AND FromDt <= @To AND Todt >= @From",
                                     "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID, "@To", strToDt, "@From", strFromDt)) > 0 Then
            Return FnMsgAnswer("0", "V023", "The depreciation of " & strFromDt & " to " & strToDt)
        End If
        Dim drEnt As DataRow = FnXMLRow(strXML, "ENTITY")
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO FAM_tDepreciation (BrID, PrdID, AcctID, FromDt, Todt, MnuID, Approve, Posted, CrtdBy, CrtdDt)" &
                                " VALUES (@Br, @Prd, @Acct, @From, @To, @Mnu, 'N', 'N', @Usr, @Dt)",
                                "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID, "@From", strFromDt, "@To", strToDt,
                                "@Mnu", drEnt("evMnuId"), "@Usr", drEnt("evUsrId"), "@Dt", drEnt("evDateTime"))
        Return FnMsgAnswer("-1", "P006")
    End Function

    ''' <summary>
    ''' The start of the next period (Column1): the day after the last one recorded, or the account's
    ''' DateOfInstall (DateOfPurchase when it has none); "0" when it is not an approved purchase.
    ''' </summary>
    Public Function FnFetchBasic(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Return FnSelect(strUnqID, "SELECT IFNULL((SELECT date(MAX(Todt), '+1 day') FROM FAM_tDepreciation" & DepWhere & "), IFNULL(NULLIF(DateOfInstall, ''), DateOfPurchase)) AS Column1" &
                          " FROM FAM_tMasterCreation WHERE BrID = @Br AND PrdID = @Prd AND AccountID = @Acct AND Approve IN ('Y', 'M')", "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
    End Function

    ''' <summary>
    ''' The depreciation that waits for the account, with its queue entry (PK_ID, FromDt, Todt); "0"
    ''' when none waits.
    ''' </summary>
    Public Function FuncFAM_sSELPurchase(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Object) As String()
        Return FnSelect(strUnqID, "SELECT u.HDU_PK_ID AS PK_ID, d.FromDt, d.Todt FROM FAM_tDepreciation d JOIN TT_tUnAuth u ON u.MnuID = d.MnuID AND u.KeyVal = d.BrID || '|' || d.PrdID || '|' || d.AcctID" &
                          " WHERE d.BrID = @Br AND d.PrdID = @Prd AND d.AcctID = @Acct AND d.Approve = 'N'", "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
    End Function

    ''' <summary>
    ''' The last approved depreciation of the account (FromDt, Todt, Rate, Days, OpenValue, DepreAmt,
    ''' CloseValue, Posted); "0" while one waits or when none is approved.
    ''' </summary>
    Public Function FuncFAM_sSELPurchaseView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Object) As String()
        Return FnSelect(strUnqID, "SELECT FromDt, Todt, Rate, Days, OpenValue, DepreAmt, CloseValue, Posted FROM FAM_tDepreciation" & DepWhere &
                          " AND Approve = 'Y' AND NOT EXISTS (SELECT 1 FROM FAM_tDepreciation" & DepWhere & " AND Approve = 'N') ORDER BY Todt DESC LIMIT 1",
                          "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
    End Function

    ''' <summary>
    ''' Approves period strFromDt to strToDt: computes its depreciation and records it with the
    ''' account's value before and after, approved by the request's user on strAuditDt. "-1" with the
    ''' row recorded; "0" when that period does not wait.
    ''' </summary>
    Public Function FuncFAM_sDeprectionAPP(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                           ByVal strAuditDt As String, ByVal strFromDt As String, ByVal strToDt As String) As String()
        Dim drDep As DataRow = FnDepreciation(strUnqID, strBrID, strPrdID, strAcctID, strFromDt, strToDt)
        If drDep Is Nothing Then Return DAComCon.FuncResult("0")
        Dim decClose As Decimal = FnNum(drDep("OpenValue")) - FnNum(drDep("DepreAmt"))
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "UPDATE FAM_tDepreciation SET Rate = @Rate, Days = @Days, OpenValue = @Open, DepreAmt = @Amt, CloseValue = @Close," &
                                " Approve = 'Y', ApprvdBy = @Usr, ApprvdDt = @Dt" & DepWhere & " AND FromDt = @From AND Todt = @To AND Approve = 'N'",
                                "@Rate", drDep("Rate"), "@Days", drDep("Days"), "@Open", FnNum(drDep("OpenValue")).ToString(Globalization.CultureInfo.InvariantCulture),
                                "@Amt", drDep("DepreAmt"), "@Close", decClose.ToString(Globalization.CultureInfo.InvariantCulture),
                                "@Usr", FnXMLRow(strXML, "ENTITY")("evUsrId"), "@Dt", strAuditDt,
                                "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID, "@From", strFromDt, "@To", strToDt)
        If intRows = 0 Then Return DAComCon.FuncResult("0")
        Return FnSelect(strUnqID, "SELECT * FROM FAM_tDepreciation" & DepWhere & " AND FromDt = @From", "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID, "@From", strFromDt)
    End Function

    ''' <summary>
    ''' Rejects the depreciation that waits for the account (it is dropped): "-1", or "0" when none
    ''' waits. arrFields: the other fields the screen passes, not read.
    ''' </summary>
    Public Function FuncFAM_sPurchaseAPP1(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal ParamArray arrFields() As Object) As String()
        Return DAComCon.FuncResult(If(FnDropWaiting(strUnqID, strBrID, strPrdID, strAcctID), "-1", "0"))
    End Function

    ''' <summary>
    ''' Takes the rejected depreciation (key strKey) out of the approval queue of menu strMnuID.
    ''' </summary>
    Public Function FuncFAM_sUnauthUpd(ByVal strUnqID As String, ByVal strKey As String, ByVal strMnuID As String, ByVal strDispFld As String) As String()
        Return New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnDelUnAuthRecs(strUnqID, strMnuID, strKey, "")
    End Function

    ''' <summary>
    ''' Withdraws the depreciation that waits for the account of the screen's key strKey
    ''' (BrId|PrdID|AcctID): "1" when it is removed, "-1" when none waits (the screen reads "-1" as
    ''' failed).
    ''' </summary>
    Public Function FnDeleteVendor(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strKey As String) As String()
        Return DAComCon.FuncResult(If(FnDropWaiting(strUnqID, strBrID, strPrdID, strKey.Split("|"c).Last()), "1", "-1"))
    End Function

    Private Function FnDropWaiting(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As Boolean
        Return objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM FAM_tDepreciation" & DepWhere & " AND Approve = 'N'", "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID) > 0
    End Function
End Class
End Namespace
