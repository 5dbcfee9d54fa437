Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_CustInfo
''' <summary>
''' The key checks of the investment screens. A dividend entry is keyed by its fund (FundCode,
''' FundName of the screen's INV_TDivReceivables) and kept in INV_TDivReceivables; an investment
''' transaction by TBLCONTROL/AcctID, kept in INV_tTransaction. Each check answers "-1" with the
''' screen XML when the record may go on, or "0" with the screen XML and its message.
''' </summary>
Public Class ClsBL_DividendReceivedEntry
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Screen table, its key columns, the stored table; the first screen table that the request
    ''' holds names the record.
    ''' </summary>
    Private ReadOnly arrRecords(,) As String

    Public Sub New()
        Me.New({{"INV_TDivReceivables", "FundCode,FundName", "INV_TDivReceivables"}, {"TBLCONTROL", "AcctID", "INV_tTransaction"}})
    End Sub

    ''' <summary>
    ''' The checks on the records arrRec names: screen table, its key columns, the stored table.
    ''' </summary>
    Protected Sub New(ByVal arrRec(,) As String)
        arrRecords = arrRec
    End Sub

    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' The index in arrRecords of the request's record, and its key row.
    ''' </summary>
    Private Function FnRecord(ByVal strXML As String, ByRef drKey As DataRow) As Integer
        For i As Integer = 0 To arrRecords.GetUpperBound(0)
            Dim dtScr As DataTable = objTdll.FnXMLTableToDS(strXML, arrRecords(i, 0)).Tables(0)
            If dtScr.Rows.Count = 0 Then Continue For
            For Each strCol As String In arrRecords(i, 1).Split(","c)
                If Not dtScr.Columns.Contains(strCol) Then dtScr.Columns.Add(strCol, GetType(String))
            Next
            drKey = dtScr.Rows(0)
            Return i
        Next
        Throw New ArgumentException("The request holds no record of these screens")
    End Function

    ''' <summary>
    ''' The screen XML with messages (ID, caption parameter) appended; status "0" when any is
    ''' given, else "-1".
    ''' </summary>
    Private Function FnAnswer(ByVal strXML As String, ByVal lstMsg As List(Of String())) As String()
        Dim colEnt() As Collection = Nothing
        Dim dsScr As DataSet = Nothing
        Dim strErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(strXML, colEnt, dsScr, strErrMsg, ScrXmlSchema)
        For Each arrMsg As String() In lstMsg
            Dim strText As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(arrMsg(1), objTdll.FNReadResource(arrMsg(0), "en-US", "MSG"))
            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, arrMsg(0), "VALIDATION", strText, arrMsg(2))
        Next
        Return DAComCon.FuncResult(If(lstMsg.Count > 0, "0", "-1"), objXMLMsg.FuncSetXMLString(colEnt, dsScr, strErrMsg))
    End Function

    ''' <summary>
    ''' "0" with V002 for each key field of the record left empty.
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drKey As DataRow = Nothing
        Dim intRec As Integer = FnRecord(strXML, drKey)
        Dim lstMsg As New List(Of String())
        For Each strCol As String In arrRecords(intRec, 1).Split(","c)
            If Convert.ToString(drKey(strCol)).Trim() = "" Then
                lstMsg.Add({"V002", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, arrRecords(intRec, 0), strCol), strCol})
            End If
        Next
        Return FnAnswer(strXML, lstMsg)
    End Function

    ''' <summary>
    ''' "0" with P019 when no record with the key is stored, whatever its state.
    ''' </summary>
    Public Function FnChkExists(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drKey As DataRow = Nothing
        Dim intRec As Integer = FnRecord(strXML, drKey)
        Dim lstParam As New List(Of Object)
        For Each strCol As String In arrRecords(intRec, 1).Split(","c)
            lstParam.Add("@" & strCol)
            lstParam.Add(drKey(strCol))
        Next
        Dim strWhere As String = String.Join(" AND ", arrRecords(intRec, 1).Split(","c).Select(Function(c) c & " = @" & c))
        Dim lstMsg As New List(Of String())
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & arrRecords(intRec, 2) & " WHERE " & strWhere, lstParam.ToArray())) = 0 Then lstMsg.Add({"P019", "", ""})
        Return FnAnswer(strXML, lstMsg)
    End Function
End Class
End Namespace
