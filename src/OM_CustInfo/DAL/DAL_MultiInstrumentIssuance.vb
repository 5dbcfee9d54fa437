Imports TTDataAccess.FRW.TTDataAccess

Namespace CustInfo.DAL
''' <summary>
''' Drafts issued several at a time (OM_MultiInstrumentIssuance): an issue is a group of the branch
''' and business day (InsgrpID, sequence INSGRP), one row per draft in SAM_tMultiTransactions, from the
''' screen's grid (TBLCONTROL/DataGrid_GrdXml, ITEMDET rows: InstNo, AcctID the account it is paid
''' from, Favouring, PayableAt, Amount). Approve "N" while the issue waits for approval, "Y" once
''' approved (then posted to FAS_tJournal), "R" rejected. Calls answer "-1" for done, "0" for not.
''' </summary>
Public Class DAL_MultiInstrumentIssuance
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const GroupWhere As String = " WHERE BrID = @Br AND BusnDt = @Dt AND InsgrpID = @Grp"

    Public Property ScrXmlSchema As String

    Private Function FnRow(ByVal strXML As String, ByVal strTable As String) As DataRow
        Return objTdll.FnXMLTableToDS(strXML, strTable).Tables(0).Rows(0)
    End Function

    ''' <summary>
    ''' The branch (evBrId), day and group of the request (MAINTAG screen XML).
    ''' </summary>
    Private Function FnGroup(ByVal strXML As String) As Object()
        Dim drHdr As DataRow = FnRow(strXML, "SAM_tMultiTransactions")
        Return {"@Br", FnRow(strXML, "ENTITY")("evBrId"), "@Dt", clsInstLdgrPosting.FnDate(drHdr("BusnDt")), "@Grp", drHdr("InsgrpID")}
    End Function

    ''' <summary>
    ''' "-1" when the branch strBrID is in the branch master, so its cash may be worked on the day
    ''' strBusnDt; else "V012". No cash tills are kept in this program.
    ''' </summary>
    Public Function Fn_CSH_sChkCshAcctForBO(ByVal strUnqID As String, ByVal strUsrID As String, ByVal strBrID As String, ByVal strCyID As String, ByVal strBusnDt As String) As String
        Return If(CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tBrMst WHERE BrID = @Br", "@Br", strBrID)) > 0, "-1", "V012")
    End Function

    ''' <summary>
    ''' "-1" with InvLstNo, the number the next draft of operation strOprID takes: the one after the
    ''' highest draft number stored for the operation, 1 when there is none.
    ''' </summary>
    Public Function FnREM_sGetCurInstVal(ByVal strUnqID As String, ByVal strOprID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID, "SELECT COALESCE(MAX(CAST(InstNo AS INTEGER)), 0) + 1 AS InvLstNo FROM SAM_tMultiTransactions WHERE OprID = @Opr", "@Opr", strOprID)))
    End Function

    ''' <summary>
    ''' Writes the drafts of the request's grid as issue InsgrpID, waiting for approval: "-1", or "0"
    ''' when the grid holds none or the branch has an issue of that number on the day.
    ''' </summary>
    Public Function FnREM_sInsMultiDDDetails(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim arrGrp() As Object = FnGroup(strXML)
        Dim drHdr As DataRow = FnRow(strXML, "SAM_tMultiTransactions")
        Dim dsGrid As DataSet = objTdll.FnXMLToDS(Convert.ToString(FnRow(strXML, "TBLCONTROL")("DataGrid_GrdXml")))
        If dsGrid.Tables.Count = 0 OrElse dsGrid.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("0")
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tMultiTransactions" & GroupWhere, arrGrp)) > 0 Then Return DAComCon.FuncResult("0")
        Dim strOprID As String = Convert.ToString(FnRow(strXML, "INT_tInstLdgrHdr")("OprID"))
        Dim strUsr As String = FnRow(strXML, "ENTITY")("evUsrId")
        Dim intSl As Integer = 0
        For Each drDraft As DataRow In dsGrid.Tables(0).Rows
            intSl += 1
            Dim drOut As DataRow = dsGrid.Tables(0).Copy().Rows(intSl - 1)
            For Each strCol As String In {"BrID", "BusnDt", "InsgrpID", "SlNo", "TransBrID", "CyID", "InstDate", "OprID", "Approve", "CrtdBy"}
                If Not drOut.Table.Columns.Contains(strCol) Then drOut.Table.Columns.Add(strCol, GetType(String))
            Next
            drOut("BrID") = arrGrp(1) : drOut("BusnDt") = arrGrp(3) : drOut("InsgrpID") = arrGrp(5) : drOut("SlNo") = intSl
            drOut("TransBrID") = drHdr("TransBrID") : drOut("CyID") = drHdr("CyID") : drOut("InstDate") = drHdr("InstDate")
            drOut("OprID") = strOprID : drOut("Approve") = "N" : drOut("CrtdBy") = strUsr
            objTxn.FuncInsertRow(strUnqID, "SAM_tMultiTransactions", drOut)
        Next
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' The issue of the request by tag: MC replaces its waiting drafts by the grid, A approves them,
    ''' R marks them rejected, D (delete) removes them while they wait. "-1", or "0" when the issue has
    ''' no draft in the state the tag needs.
    ''' </summary>
    Public Function FnREM_sUpdMultiDDDetails(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Dim arrGrp() As Object = FnGroup(strXML)
        Dim strUsr As String = FnRow(strXML, "ENTITY")("evUsrId")
        Dim intRows As Integer
        Select Case strOprtn
            Case "MC"
                intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM SAM_tMultiTransactions" & GroupWhere & " AND Approve = 'N'", arrGrp)
                If intRows > 0 Then Return FnREM_sInsMultiDDDetails(strUnqID, strXML)
            Case "A"
                intRows = objTxn.FuncExecNonQuery(strUnqID, "UPDATE SAM_tMultiTransactions SET Approve = 'Y', ApprvdBy = @Usr" & GroupWhere & " AND Approve = 'N'", arrGrp.Concat({"@Usr", strUsr}).ToArray())
            Case "R"
                intRows = objTxn.FuncExecNonQuery(strUnqID, "UPDATE SAM_tMultiTransactions SET Approve = 'R', ApprvdBy = @Usr" & GroupWhere & " AND Approve = 'N'", arrGrp.Concat({"@Usr", strUsr}).ToArray())
            Case Else
                intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM SAM_tMultiTransactions" & GroupWhere & " AND Approve = 'N'", arrGrp)
        End Select
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' Posts the approved drafts of issue strInsGrp to FAS_tJournal: each debited to the account it is
    ''' paid from (Purpose DRAFT) and credited to drafts payable (Purpose DDPAYABLE, the account the
    ''' draft number). "-1" with the number of drafts posted.
    ''' </summary>
    Public Function FNREM_sAutoPostLdgrIns(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBusnDt As String, ByVal strUsrID As String, ByVal strInsGrp As String) As String()
        Dim arrGrp() As Object = {"@Br", strBrID, "@Dt", clsInstLdgrPosting.FnDate(strBusnDt), "@Grp", strInsGrp, "@Usr", strUsrID}
        Dim intDrafts As Integer = 0
        For Each arrSide() As String In {New String() {"D", "AcctID", "DRAFT"}, New String() {"C", "InstNo", "DDPAYABLE"}}
            intDrafts = objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO FAS_tJournal (BrID, TxnDate, PrdID, AcctID, DrCr, Amount, Purpose, Narration, CrtdBy)" &
                                                " SELECT BrID, BusnDt, OprID, " & arrSide(1) & ", @DrCr, Amount, @Pur, 'Draft ' || InstNo || ' favouring ' || Favouring, @Usr" &
                                                " FROM SAM_tMultiTransactions" & GroupWhere & " AND Approve = 'Y' ORDER BY SlNo", arrGrp.Concat({"@DrCr", arrSide(0), "@Pur", arrSide(2)}).ToArray())
        Next
        Return DAComCon.FuncResult("-1", intDrafts.ToString())
    End Function

    ''' <summary>
    ''' The approved drafts of issue strInsGrp (SlNo, InstNo, AcctID, Favouring, PayableAt, Amount) as
    ''' DataSet XML, "" when there are none.
    ''' </summary>
    Public Function FnREM_sViewMultiDDDetails(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBusnDt As String, ByVal strInsGrp As String) As String
        Return objTxn.FuncGetResult(strUnqID, "SELECT SlNo, InstNo, AcctID, Favouring, PayableAt, Amount FROM SAM_tMultiTransactions" & GroupWhere & " AND Approve = 'Y' ORDER BY SlNo", "-1", "0",
                                    "@Br", strBrID, "@Dt", clsInstLdgrPosting.FnDate(strBusnDt), "@Grp", strInsGrp)(1)
    End Function

    ''' <summary>
    ''' "-1" while issue strInsGrp of the branch and day waits for approval (it may be changed), "0"
    ''' when it is approved or there is none.
    ''' </summary>
    Public Function FnREM_sChkApproval(ByVal strUnqID As String, ByVal strBrID As String, ByVal strInsGrp As String, ByVal strBusnDt As String) As String
        Return If(CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tMultiTransactions" & GroupWhere & " AND Approve = 'N'",
                                             "@Br", strBrID, "@Dt", clsInstLdgrPosting.FnDate(strBusnDt), "@Grp", strInsGrp)) > 0, "-1", "0")
    End Function
End Class
End Namespace
