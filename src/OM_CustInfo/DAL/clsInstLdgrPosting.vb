Imports System.Globalization
Imports TTDataAccess.FRW.TTDataAccess

''' <summary>
''' The ledger engine of the instalment ledger screens (OM_CUSInstLdgr, module "CUS", header table
''' CUS_tShrInstLdgrHdr; OM_DivPayLdgr, module "INT", header INT_tInstLdgrHdr). An instalment group
''' (InsGrpID, numbered per branch by the sequence INSGRP) is one header row and its ledger entries in
''' SAM_tInstLdgr: one entry for each amount of a row of the screen's grid (TBLCONTROL/BOXML, ITEMDET
''' rows) under a GL head of the operation (SAM_tOprtnHead; the grid has a column per head). Approve is
''' "N" while the group waits for approval and "Y" once approved: approval posts it to the journal
''' FAS_tJournal, each entry credited to its account and each grid row's total debited to the account
''' it was paid from (TxnBranch, TxnProduct, TxnACNo; Purpose its payment option, e.g. TCSH cash).
''' A menu that needs no approval (TT_tMenuApprv) has its group approved and posted at once.
''' </summary>
Public Class clsInstLdgrPosting
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private ReadOnly objSeq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private ReadOnly objUna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private Shared ReadOnly arrDateFormats() As String = {"yyyy-MM-dd", "dd-MM-yyyy", "dd/MM/yyyy", "yyyy-MM-ddTHH:mm:ss", "dd/MM/yyyy HH:mm:ss"}
    Friend Const GroupWhere As String = " WHERE BrID = @Br AND BusnDt = @Dt AND InsGrpID = @Grp"

    ''' <summary>
    ''' The captions of the screen, for the messages.
    ''' </summary>
    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' A business date as the tables keep it (yyyy-MM-dd), from the forms the screens pass
    ''' (yyyy-MM-dd, dd-MM-yyyy, dd/MM/yyyy); other text unchanged.
    ''' </summary>
    Friend Shared Function FnDate(ByVal strDate As String) As String
        Dim dtVal As Date
        If Date.TryParseExact(If(strDate, "").Trim(), arrDateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dtVal) Then Return dtVal.ToString("yyyy-MM-dd")
        Return strDate
    End Function

    ''' <summary>
    ''' The header table of module "CUS" (share ledger) or "INT" (dividend ledger).
    ''' </summary>
    Friend Shared Function FnHdrTable(ByVal strModule As String) As String
        Return If(strModule = "INT", "INT_tInstLdgrHdr", "CUS_tShrInstLdgrHdr")
    End Function

    ''' <summary>
    ''' Numeric text as a Double; blank or other text is 0.
    ''' </summary>
    Friend Shared Function FnAmt(ByVal objVal As Object) As Double
        Dim dblVal As Double
        If objVal Is Nothing OrElse IsDBNull(objVal) Then Return 0
        Return If(Double.TryParse(CStr(objVal), NumberStyles.Any, CultureInfo.InvariantCulture, dblVal), dblVal, 0)
    End Function

    ''' <summary>
    ''' The answer of the posting calls: status, group or error XML, records not processed, "", messages.
    ''' </summary>
    Private Shared Function FnAnswer(ByVal strStatus As String, ByVal strValue As String, Optional ByVal strCount As String = "0") As String()
        Return New String() {strStatus, strValue, strCount, "", ""}
    End Function

    Private Function FnFail(ByVal strMsgID As String, ByVal strLang As String, ByVal strCtrl As String, ByVal strTable As String) As String()
        Return FnAnswer("0", objXMLMsg.FuncAppendMessage("", strMsgID, "VALIDATION", objXMLMsg.FnGetMsg(strMsgID, strLang, strCtrl, strTable, ScrXmlCaption), strCtrl))
    End Function

    ''' <summary>
    ''' Saves the group of the screen XML as a new group: "-1" with its InsGrpID; "0" with the
    ''' messages when no grid row holds an amount.
    ''' </summary>
    Public Function FnInsertInstLdgrEntry(ByVal strUnqID As String, ByVal strXML As String, ByVal strModule As String, ByVal strArg4 As String, ByVal AllowOverride As Boolean, ByVal intArg6 As Integer) As String()
        Return FnSave(strUnqID, strXML, strModule, True)
    End Function

    ''' <summary>
    ''' Replaces the entries of the waiting group InsGrpID of the screen XML with its grid: "-1" with
    ''' the InsGrpID; "0" when that group is not waiting or no grid row holds an amount.
    ''' </summary>
    Public Function FnUpdateInstLdgrEntry(ByVal strUnqID As String, ByVal strXML As String, ByVal strModule As String, ByVal strArg4 As String, ByVal AllowOverride As Boolean, ByVal intArg6 As Integer) As String()
        Return FnSave(strUnqID, strXML, strModule, False)
    End Function

    Private Function FnSave(ByVal strUnqID As String, ByVal strXML As String, ByVal strModule As String, ByVal blnNew As Boolean) As String()
        Dim colEnt() As Collection = Nothing, dsScr As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(strXML, colEnt, dsScr, strMsg)
        Dim objGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim strLang As String = objGen.FnRtnEntColValue(colEnt, "evUsrBrwLang")
        Dim strUsr As String = objGen.FnRtnEntColValue(colEnt, "evUsrId")
        Dim strMnu As String = objGen.FnRtnEntColValue(colEnt, "evMnuId")
        Dim strTable As String = FnHdrTable(strModule)
        Dim drHdr As DataRow = dsScr.Tables(strTable).Rows(0)
        drHdr("BusnDt") = FnDate(objGen.FnRtnEntColValue(colEnt, "evBusnsDt"))
        Dim dtGrid As DataTable = FnGrid(dsScr.Tables("TBLCONTROL").Rows(0)("BOXML"))
        Dim dtHeads As DataTable = FnHeads(strUnqID, drHdr("OprID"))
        If dtGrid Is Nothing OrElse Not dtGrid.Rows.Cast(Of DataRow).Any(Function(r) dtHeads.Rows.Cast(Of DataRow).Any(Function(h) dtGrid.Columns.Contains(h("GLHeadName")) AndAlso FnAmt(r(h("GLHeadName"))) <> 0)) Then
            Return FnFail("V002", strLang, "TxnAmount", "ITEMDET")
        End If
        Dim arrGrp() As Object
        If blnNew Then
            Dim strNext As String = objTdll.FnXMLToDS(objSeq.GetNextValue(strUnqID, "INSGRP", drHdr("BrID"))).Tables(0).Rows(0)("Value")
            drHdr("InsGrpID") = objTdll.FnXMLToDS(objSeq.SetNextValue(strUnqID, strNext, "INSGRP", "", drHdr("BrID"))).Tables(0).Rows(0)("Value")
            arrGrp = {"@Br", drHdr("BrID"), "@Dt", drHdr("BusnDt"), "@Grp", drHdr("InsGrpID")}
            For Each strCol As String In {"MnuID", "Approve", "Reject", "CrtdBy", "CrtdDt"}
                If Not drHdr.Table.Columns.Contains(strCol) Then drHdr.Table.Columns.Add(strCol, GetType(String))
            Next
            drHdr("MnuID") = strMnu : drHdr("Approve") = "N" : drHdr("Reject") = "N" : drHdr("CrtdBy") = strUsr : drHdr("CrtdDt") = Now.ToString("yyyy-MM-dd HH:mm:ss")
            objTxn.FuncInsertRow(strUnqID, strTable, drHdr)
        Else
            arrGrp = {"@Br", drHdr("BrID"), "@Dt", drHdr("BusnDt"), "@Grp", drHdr("InsGrpID")}
            If objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & strTable & GroupWhere & " AND Approve = 'N' AND Reject = 'N'", arrGrp) = 0 Then Return FnFail("V002", strLang, "InsGrpID", strTable)
            objTxn.FuncUpdateRow(strUnqID, strTable, drHdr, "BrID, BusnDt, InsGrpID")
            objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & strTable & " SET LstModBy = @Usr, LstModDt = @Now" & GroupWhere, arrGrp.Concat({"@Usr", strUsr, "@Now", Now.ToString("yyyy-MM-dd HH:mm:ss")}).ToArray())
            objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM SAM_tInstLdgr" & GroupWhere, arrGrp)
        End If
        For intRow As Integer = 0 To dtGrid.Rows.Count - 1
            Dim drRow As DataRow = dtGrid.Rows(intRow)
            For Each drHead As DataRow In dtHeads.Rows
                If Not dtGrid.Columns.Contains(drHead("GLHeadName")) OrElse FnAmt(drRow(drHead("GLHeadName"))) = 0 Then Continue For
                objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO SAM_tInstLdgr (BrID, BusnDt, InsGrpID, InsGrpSlNo, Module, OprID, AcctBrID, PrdID, AcctID, CyID, GLHeadName, OptnTypeID, TxnAmt," &
                                        " SetGLHeadID, TxnBrID, TxnPrdID, TxnAcctNo, InstrNo, InstrDt, Narration, TokenNo, TxnID, Approve, Reject, CrtdBy)" &
                                        " VALUES (@Br, @Dt, @Grp, @Sl, @Mod, @Opr, @ABr, @Prd, @Acct, @Cy, @Head, @Type, @Amt, @Opt, @TBr, @TPrd, @TAcct, @Chq, @ChqDt, @Narr, @Tok, @Txn, 'N', 'N', @Usr)",
                                        arrGrp.Concat({"@Sl", intRow + 1, "@Mod", strModule, "@Opr", drHdr("OprID"), "@ABr", FnCell(drRow, "BrID", drHdr("BrID")),
                                                       "@Prd", FnCell(drRow, "PrdID", drHdr("PrdID")), "@Acct", FnCell(drRow, "AcctID", drHdr("AcctID")), "@Cy", drHdr("CyID"),
                                                       "@Head", drHead("GLHeadName"), "@Type", drHead("OptnTypeID"), "@Amt", FnAmt(drRow(drHead("GLHeadName"))),
                                                       "@Opt", FnCell(drRow, "Option", ""), "@TBr", FnCell(drRow, "TxnBranch", ""), "@TPrd", FnCell(drRow, "TxnProduct", ""),
                                                       "@TAcct", FnCell(drRow, "TxnACNo", ""), "@Chq", FnCell(drRow, "TxnChqNo", ""), "@ChqDt", FnCell(drRow, "TxnChqDt", ""),
                                                       "@Narr", FnCell(drRow, "Narration", ""), "@Tok", If(IsNumeric(FnCell(drRow, "TokenNo", "")), FnCell(drRow, "TokenNo", ""), Nothing),
                                                       "@Txn", drHdr("InsGrpID") & "-" & (intRow + 1), "@Usr", strUsr}).ToArray())
            Next
        Next
        If objUna.FnChkApprv(strUnqID, strMnu)(0) = "0" Then FnPost(strUnqID, strTable, arrGrp, strUsr)
        Return FnAnswer("-1", CStr(drHdr("InsGrpID")))
    End Function

    Private Shared Function FnCell(ByVal drRow As DataRow, ByVal strCol As String, ByVal objDefault As Object) As Object
        If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) OrElse CStr(drRow(strCol)) = "" Then Return objDefault
        Return drRow(strCol)
    End Function

    ''' <summary>
    ''' The rows of the screen's grid (ITEMDET), Nothing when it has none.
    ''' </summary>
    Friend Function FnGrid(ByVal objBOXML As Object) As DataTable
        If IsDBNull(objBOXML) OrElse CStr(objBOXML) = "" Then Return Nothing
        Dim dsGrid As DataSet = objTdll.FnXMLToDS(CStr(objBOXML))
        Return If(dsGrid.Tables.Count = 0, Nothing, dsGrid.Tables(0))
    End Function

    ''' <summary>
    ''' The GL heads of operation strOprID (GLHeadName, OptnTypeID), in their order.
    ''' </summary>
    Friend Function FnHeads(ByVal strUnqID As String, ByVal strOprID As String) As DataTable
        Return objTxn.FuncGetDataSet(strUnqID, "SELECT GLHeadName, OptnTypeID FROM SAM_tOprtnHead WHERE OprID = @Opr ORDER BY SlNo", "@Opr", strOprID).Tables(0)
    End Function

    ''' <summary>
    ''' Approves the group and posts it to FAS_tJournal.
    ''' </summary>
    Private Sub FnPost(ByVal strUnqID As String, ByVal strTable As String, ByVal arrGrp() As Object, ByVal strUsr As String)
        Dim arrUsr() As Object = arrGrp.Concat({"@Usr", strUsr, "@Now", Now.ToString("yyyy-MM-dd HH:mm:ss")}).ToArray()
        Dim strNarr As String = "Instalment group " & arrGrp(5)
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO FAS_tJournal (BrID, TxnDate, PrdID, AcctID, DrCr, Amount, Purpose, Narration, CrtdBy)" &
                                " SELECT AcctBrID, BusnDt, PrdID, AcctID, 'C', TxnAmt, GLHeadName, @Narr, @Usr FROM SAM_tInstLdgr" & GroupWhere & " ORDER BY PK_ID",
                                arrUsr.Concat({"@Narr", strNarr}).ToArray())
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO FAS_tJournal (BrID, TxnDate, PrdID, AcctID, DrCr, Amount, Purpose, Narration, CrtdBy)" &
                                " SELECT TxnBrID, BusnDt, TxnPrdID, TxnAcctNo, 'D', SUM(TxnAmt), SetGLHeadID, @Narr, @Usr FROM SAM_tInstLdgr" & GroupWhere & " GROUP BY InsGrpSlNo ORDER BY InsGrpSlNo",
                                arrUsr.Concat({"@Narr", strNarr}).ToArray())
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE SAM_tInstLdgr SET Approve = 'Y', ApprvdBy = @Usr, ApprvdDt = @Now" & GroupWhere, arrUsr)
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & strTable & " SET Approve = 'Y', ApprvdBy = @Usr, ApprvdDt = @Now" & GroupWhere, arrUsr)
    End Sub

    ''' <summary>
    ''' Approves the waiting group InsGrpID of the screen XML and posts it: "-1" with the InsGrpID and
    ''' "0" records not processed; "0" when that group is not waiting.
    ''' </summary>
    Public Function FnApproveInstLdgrEntry(ByVal strUnqID As String, ByVal strXML As String, ByVal strModule As String, ByVal strArg4 As String, ByVal AllowOverride As Boolean, ByVal intArg6 As Integer) As String()
        Dim colEnt() As Collection = Nothing, dsScr As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(strXML, colEnt, dsScr, strMsg)
        Dim objGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim strTable As String = FnHdrTable(strModule)
        Dim drHdr As DataRow = dsScr.Tables(strTable).Rows(0)
        Dim arrGrp() As Object = {"@Br", objGen.FnRtnEntColValue(colEnt, "evBrId"), "@Dt", FnDate(objGen.FnRtnEntColValue(colEnt, "evBusnsDt")), "@Grp", drHdr("InsGrpID")}
        If objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & strTable & GroupWhere & " AND Approve = 'N' AND Reject = 'N'", arrGrp) = 0 Then
            Return FnFail("V002", objGen.FnRtnEntColValue(colEnt, "evUsrBrwLang"), "InsGrpID", strTable)
        End If
        FnPost(strUnqID, strTable, arrGrp, objGen.FnRtnEntColValue(colEnt, "evUsrId"))
        Return FnAnswer("-1", CStr(drHdr("InsGrpID")))
    End Function

    ''' <summary>
    ''' Deletes the waiting group intInsGrp of branch strBrID and day strBusnDt with its queue entry:
    ''' "-1"; "0" with V027 when it is approved, V002 when there is no such group.
    ''' </summary>
    Public Function FnDeleteInstLdgrEntry(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBusnDt As String, ByVal intInsGrp As Integer, ByVal strModule As String, ByVal strArg6 As String) As String()
        Dim strTable As String = FnHdrTable(strModule)
        Dim arrGrp() As Object = {"@Br", strBrID, "@Dt", FnDate(strBusnDt), "@Grp", intInsGrp}
        Dim dtHdr As DataTable = objTxn.FuncGetDataSet(strUnqID, "SELECT MnuID, Approve FROM " & strTable & GroupWhere, arrGrp).Tables(0)
        If dtHdr.Rows.Count = 0 Then Return DAComCon.FuncResult("0", "V002")
        If dtHdr.Rows(0)("Approve") = "Y" Then Return DAComCon.FuncResult("0", "V027")
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM SAM_tInstLdgr" & GroupWhere, arrGrp)
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & strTable & GroupWhere, arrGrp)
        objUna.FnDelUnAuthRecs(strUnqID, dtHdr.Rows(0)("MnuID"), strBrID & "|" & intInsGrp & "|" & FnDate(strBusnDt), "")
        Return DAComCon.FuncResult("-1")
    End Function
End Class
