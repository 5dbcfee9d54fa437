Imports TTDataAccess.FRW.TTDataAccess

''' <summary>
''' The postings to the accounts that screens make on approval, in the journal FAS_tJournal (one row
''' a debit or credit), and the dividend side of the dividend ledger's approval.
''' </summary>
Public Class clsAutoRenewal
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' Posts the approved depreciation of the period of the screen XML (TBLCONTROL PrdID, AcctID,
    ''' FromDt) of branch strBrID, dated strPostDt by strUsrID: its amount debited to the depreciation
    ''' (Purpose DEPRECIATION) and credited to the asset account (Purpose ASSET), and marks it posted.
    ''' "-1", or "0" when that depreciation is not approved or is posted already.
    ''' </summary>
    Public Function FnFAMPostingDEP(ByVal strUnqID As String, ByVal strUsrID As String, ByVal strPostDt As String, ByVal strBrID As String, ByVal strXML As String,
                                    ByVal AllowOverride As Object, ByVal objOption As Object) As String()
        Dim drScr As DataRow = objTdll.FnXMLTableToDS(strXML, "TBLCONTROL").Tables(0).Rows(0)
        Dim arrKey() As Object = {"@Br", strBrID, "@Prd", drScr("PrdID"), "@Acct", drScr("AcctID"), "@From", drScr("FromDt")}
        Dim Where As String = " WHERE BrID = @Br AND PrdID = @Prd AND AcctID = @Acct AND FromDt = @From AND Approve = 'Y' AND Posted = 'N'"
        Dim dtDep As DataTable = objTxn.FuncGetDataSet(strUnqID, "SELECT DepreAmt, FromDt, Todt FROM FAM_tDepreciation" & Where, arrKey).Tables(0)
        If dtDep.Rows.Count = 0 Then Return DAComCon.FuncResult("0")
        For Each arrEntry() As String In {New String() {"D", "DEPRECIATION"}, New String() {"C", "ASSET"}}
            objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO FAS_tJournal (BrID, TxnDate, PrdID, AcctID, DrCr, Amount, Purpose, Narration, CrtdBy) VALUES (@Br, @Dt, @Prd, @Acct, @DrCr, @Amt, @Pur, @Narr, @Usr)",
                                    arrKey.Concat({"@Dt", strPostDt, "@DrCr", arrEntry(0), "@Amt", dtDep.Rows(0)("DepreAmt"), "@Pur", arrEntry(1),
                                                   "@Narr", "Depreciation " & dtDep.Rows(0)("FromDt") & " to " & dtDep.Rows(0)("Todt"), "@Usr", strUsrID}).ToArray())
        Next
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE FAM_tDepreciation SET Posted = 'Y'" & Where, arrKey)
        Return DAComCon.FuncResult("-1")
    End Function
    ''' <summary>
    ''' The journal side of an approved dividend payment (the screen XML's INT_tInstLdgrHdr: BRSAcctID,
    ''' BRSPrdID, FromYr, ToYr, InsGrpID) of branch strBrID: each declared year FromYr to ToYr of the
    ''' share product not yet paid to the account is recorded paid by this group (CUS_tDivPaid), so it
    ''' is not paid again; the money itself is posted with the group by clsInstLdgrPosting. "-1" with
    ''' the number of years recorded.
    ''' </summary>
    Public Function FnJLPosting_DIV(ByVal strUnqID As String, ByVal strUsrID As String, ByVal strPostDt As String, ByVal strBrID As String, ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Dim drHdr As DataRow = objTdll.FnXMLTableToDS(strXML, "INT_tInstLdgrHdr").Tables(0).Rows(0)
        Dim intYrs As Integer = objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO CUS_tDivPaid (BrID, AcctID, DivYr, InsGrpID, PaidDt, PaidBy)" &
                                " SELECT @Br, @Acct, DivYr, @Grp, @Dt, @Usr FROM CUS_tDivRate d WHERE PrdID = @Prd AND DivYr BETWEEN CAST(@From AS INTEGER) AND CAST(@To AS INTEGER)" &
                                " AND NOT EXISTS (SELECT 1 FROM CUS_tDivPaid p WHERE p.BrID = @Br AND p.AcctID = @Acct AND p.DivYr = d.DivYr)",
                                "@Br", strBrID, "@Acct", drHdr("BRSAcctID"), "@Prd", drHdr("BRSPrdID"), "@From", drHdr("FromYr"), "@To", drHdr("ToYr"),
                                "@Grp", drHdr("InsGrpID"), "@Dt", strPostDt, "@Usr", strUsrID)
        Return DAComCon.FuncResult("-1", intYrs.ToString())
    End Function
End Class
