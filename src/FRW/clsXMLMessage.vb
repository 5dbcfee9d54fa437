Imports System.IO
Imports System.Security

Namespace Global.WELNONOFRW.FRW.TTXMLMessage
''' <summary>
''' The screen XML that passes between the front end and a screen object:
''' <code>
''' &lt;SCREEN&gt;
'''   &lt;ENTITY&gt;&lt;evUsrId&gt;ADM&lt;/evUsrId&gt;&lt;evOprtnTag&gt;N&lt;/evOprtnTag&gt;...&lt;/ENTITY&gt;
'''   &lt;DETAIL&gt;...the screen's tables, as DataSet XML...&lt;/DETAIL&gt;
'''   &lt;ERRMSG&gt;&lt;Process&gt;&lt;ID&gt;P001&lt;/ID&gt;&lt;CTRLID /&gt;&lt;MSGVALUE&gt;...&lt;/MSGVALUE&gt;&lt;/Process&gt;&lt;/ERRMSG&gt;
''' &lt;/SCREEN&gt;
''' </code>
''' The entity values are held in Coln(0) (their names, in order) and Coln(1) (their values, keyed
''' by name without regard to case).
''' </summary>
Public Class clsXMLMessage
    Private Const EntityTag As String = "ENTITY"
    Private Const MessageTag As String = "ERRMSG"
    Private ReadOnly objGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    <ThreadStatic> Private Shared xdRequest As XmlDocument

    ''' <summary>
    ''' The value of the first element strTable/strColumn (names without regard to case) of the
    ''' screen XML that this thread read last (the request the screen serves), "" when it has none.
    ''' The framework and data classes read from it what their callers do not pass them, as the
    ''' branch of a record asked for by number or the menu of the screen (ENTITY/evMnuId).
    ''' </summary>
    Public Shared Function FnRequestValue(ByVal strTable As String, ByVal strColumn As String) As String
        If xdRequest Is Nothing Then Return ""
        For Each xnRow As XmlNode In xdRequest.GetElementsByTagName("*")
            If Not String.Equals(xnRow.Name, strTable, StringComparison.OrdinalIgnoreCase) Then Continue For
            For Each xnCol As XmlNode In xnRow.ChildNodes
                If String.Equals(xnCol.Name, strColumn, StringComparison.OrdinalIgnoreCase) Then Return xnCol.InnerText
            Next
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Splits the screen XML into its entity values, its tables (read with strSchema when one is
    ''' given) and its messages.
    ''' </summary>
    Public Function FuncGetXMLString(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet, ByRef StrErrMsg As String, Optional ByVal strSchema As String = "") As Boolean
        Dim xdDoc As XmlDocument = FnLoadScreen(strXML, DS, StrErrMsg, strSchema)
        Coln = {New Collection, New Collection}
        Dim xnEnt As XmlNode = xdDoc.DocumentElement(EntityTag)
        If xnEnt IsNot Nothing Then
            For Each xnVal As XmlNode In xnEnt.ChildNodes
                If xnVal.NodeType = XmlNodeType.Element Then objGen.FnChngEntColValues(Coln, xnVal.Name, xnVal.InnerText)
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' The same, with the entity values as the one row of the first table of dsEnt.
    ''' </summary>
    Public Function FuncGetXMLString(ByVal strXML As String, ByRef dsEnt As DataSet, ByRef DS As DataSet, ByRef StrErrMsg As String, Optional ByVal strSchema As String = "") As Boolean
        Dim xdDoc As XmlDocument = FnLoadScreen(strXML, DS, StrErrMsg, strSchema)
        dsEnt = New DataSet
        Dim dtEnt As DataTable = dsEnt.Tables.Add(EntityTag)
        Dim drEnt As DataRow = dtEnt.NewRow()
        dtEnt.Rows.Add(drEnt)
        Dim xnEnt As XmlNode = xdDoc.DocumentElement(EntityTag)
        If xnEnt IsNot Nothing Then
            For Each xnVal As XmlNode In xnEnt.ChildNodes
                If xnVal.NodeType <> XmlNodeType.Element Then Continue For
                If Not dtEnt.Columns.Contains(xnVal.Name) Then dtEnt.Columns.Add(xnVal.Name, GetType(String))
                drEnt(xnVal.Name) = xnVal.InnerText
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads the tables into a new DS and the request's messages into StrErrMsg, and keeps the
    ''' screen XML as the request of this thread (FnRequestValue).
    ''' </summary>
    Private Function FnLoadScreen(ByVal strXML As String, ByRef DS As DataSet, ByRef StrErrMsg As String, ByVal strSchema As String) As XmlDocument
        Dim xdDoc As New XmlDocument
        xdDoc.LoadXml(strXML)
        xdRequest = xdDoc
        DS = New DataSet
        If Not String.IsNullOrEmpty(strSchema) Then DS.ReadXmlSchema(New StringReader(strSchema))
        Dim xnMsg As XmlNode = xdDoc.DocumentElement(MessageTag)
        StrErrMsg = If(xnMsg Is Nothing, "", xnMsg.OuterXml)
        For Each xnData As XmlNode In xdDoc.DocumentElement.ChildNodes
            If xnData.NodeType = XmlNodeType.Element AndAlso xnData.Name <> EntityTag AndAlso xnData.Name <> MessageTag Then
                DS.ReadXml(New StringReader(xnData.OuterXml))
                DS.DataSetName = xnData.Name
                Exit For
            End If
        Next
        Return xdDoc
    End Function

    ''' <summary>
    ''' Builds the screen XML from the entity values, the tables and the messages.
    ''' </summary>
    Public Function FuncSetXMLString(ByVal Coln() As Collection, ByVal DS As DataSet, ByVal StrErrMsg As String) As String
        Dim sbOut As New Text.StringBuilder("<SCREEN><" & EntityTag & ">")
        If Coln IsNot Nothing Then
            For i As Integer = 1 To Coln(0).Count
                sbOut.Append("<" & Coln(0)(i) & ">" & SecurityElement.Escape(CStr(Coln(1)(i))) & "</" & Coln(0)(i) & ">")
            Next
        End If
        sbOut.Append("</" & EntityTag & ">")
        If DS IsNot Nothing Then sbOut.Append(DS.GetXml())
        sbOut.Append(If(String.IsNullOrEmpty(StrErrMsg), "<" & MessageTag & " />", StrErrMsg))
        Return sbOut.Append("</SCREEN>").ToString()
    End Function

    ''' <summary>
    ''' The screen XML strXML (its tables read with strSchema) with one message added to those it
    ''' holds (FuncAppendMessage).
    ''' </summary>
    Public Function FuncAddMessage(ByVal strXML As String, ByVal strSchema As String, ByVal strMsgID As String, ByVal strType As String, ByVal strMsgValue As String, Optional ByVal strCtrlID As String = "") As String
        Dim colEnt() As Collection = Nothing
        Dim dsScr As DataSet = Nothing
        Dim strErrMsg As String = ""
        FuncGetXMLString(strXML, colEnt, dsScr, strErrMsg, strSchema)
        Return FuncSetXMLString(colEnt, dsScr, FuncAppendMessage(strErrMsg, strMsgID, strType, strMsgValue, strCtrlID))
    End Function

    ''' <summary>
    ''' Adds one message to the ERRMSG element StrErrMsg (an empty one when StrErrMsg is empty):
    ''' an Error element for type ERROR, Validation for VALIDATION, Process for any other.
    ''' </summary>
    Public Function FuncAppendMessage(ByVal StrErrMsg As String, ByVal strMsgID As String, ByVal strType As String, ByVal strMsgValue As String, Optional ByVal strCtrlID As String = "") As String
        Dim xdMsg As New XmlDocument
        xdMsg.LoadXml(If(String.IsNullOrEmpty(StrErrMsg), "<" & MessageTag & " />", StrErrMsg))
        Dim strKind As String = "Process"
        If String.Equals(strType, "ERROR", StringComparison.OrdinalIgnoreCase) Then strKind = "Error"
        If String.Equals(strType, "VALIDATION", StringComparison.OrdinalIgnoreCase) Then strKind = "Validation"
        Dim xnMsg As XmlElement = xdMsg.CreateElement(strKind)
        xnMsg.AppendChild(xdMsg.CreateElement("ID")).InnerText = strMsgID
        xnMsg.AppendChild(xdMsg.CreateElement("CTRLID")).InnerText = strCtrlID
        xnMsg.AppendChild(xdMsg.CreateElement("MSGVALUE")).InnerText = strMsgValue
        xdMsg.DocumentElement.AppendChild(xnMsg)
        Return xdMsg.DocumentElement.OuterXml
    End Function

    ''' <summary>
    ''' Fills the placeholders {0}, {1}, ... of strMsg with the "|"-separated values of strParams.
    ''' </summary>
    Public Shared Function FnAssgnMsgParam(ByVal strParams As String, ByVal strMsg As String) As String
        Dim arrParam() As String = If(strParams, "").Split("|"c)
        For i As Integer = 0 To arrParam.Length - 1
            strMsg = strMsg.Replace("{" & i & "}", arrParam(i))
        Next
        Return strMsg
    End Function

    ''' <summary>
    ''' The caption of a column from the screen's caption XML
    ''' (&lt;CAPTIONS&gt;&lt;Table&gt;&lt;Column&gt;Caption&lt;/Column&gt;...), looked for under
    ''' strTable, or anywhere when strTable is blank; the column name itself when there is none.
    ''' </summary>
    Public Shared Function FnReadCaption(ByVal strCaptions As String, ByVal strTable As String, ByVal strColumn As String) As String
        If String.IsNullOrEmpty(strCaptions) Then Return strColumn
        Dim xdCap As New XmlDocument
        xdCap.LoadXml(strCaptions)
        Dim strPath As String = If(String.IsNullOrWhiteSpace(strTable), "//", "//" & strTable & "/") & strColumn
        Dim xnCap As XmlNode = xdCap.SelectSingleNode(strPath)
        Return If(xnCap Is Nothing, strColumn, xnCap.InnerText)
    End Function

    ''' <summary>
    ''' Message strMsgID with the caption of strCtrl filled in.
    ''' </summary>
    Public Function FnGetMsg(ByVal strMsgID As String, ByVal strLang As String, ByVal strCtrl As String, ByVal strTable As String, ByVal strCaptions As String) As String
        Dim objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Return FnAssgnMsgParam(FnReadCaption(strCaptions, strTable, strCtrl), objTdll.FNReadResource(strMsgID, strLang, "MSG"))
    End Function
End Class
End Namespace
