Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.BL
''' <summary>
''' The checks of a customer setup master screen on the code of its record (the key column of its
''' table). Each answers "-1" when the record may go on, or "0" with an ERRMSG holding the message,
''' the caption of the code filled in. The class gives the table and its key column.
''' </summary>
Public MustInherit Class clsBl_CUSMaster
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private ReadOnly TableName, KeyCol As String
    Private _ScrXmlSchema, _ScrXmlCaption As String

    ''' <summary>
    ''' The checks on column strKeyCol of table strTable.
    ''' </summary>
    Protected Sub New(ByVal strTable As String, ByVal strKeyCol As String)
        TableName = strTable
        KeyCol = strKeyCol
    End Sub

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    ''' <summary>
    ''' "0" with message strMsgID, the caption of the key column filled in.
    ''' </summary>
    Private Function FnRefuse(ByVal strMsgID As String) As String()
        Dim strMsg As String = objXMLMsg.FnGetMsg(strMsgID, "en-US", KeyCol, TableName, _ScrXmlCaption)
        Return DAComCon.FuncResult("0", objXMLMsg.FuncAppendMessage("", strMsgID, "VALIDATION", strMsg, KeyCol))
    End Function

    ''' <summary>
    ''' The Approve of the stored record with the screen's code; Nothing when none.
    ''' </summary>
    Private Function FnStored(ByVal strUnqID As String, ByVal strXML As String) As Object
        Dim strCode As String = objTdll.FnXMLTableToDS(strXML, TableName).Tables(0).Rows(0)(KeyCol)
        Return objTxn.FuncExecScalar(strUnqID, "SELECT Approve FROM " & TableName & " WHERE " & KeyCol & " = @K", "@K", strCode)
    End Function

    ''' <summary>
    ''' A new record: "0" with P009 when one with the code waits for approval, with V023 when one
    ''' is approved.
    ''' </summary>
    Protected Function FnChkNewCode(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim objState As Object = FnStored(strUnqID, strXML)
        If objState Is Nothing Then Return DAComCon.FuncResult("-1")
        If CStr(objState) = "N" Then Return FnRefuse("P009")
        Return FnRefuse("V023")
    End Function

    ''' <summary>
    ''' An existing record: "0" with V025 when there is none with the code.
    ''' </summary>
    Protected Function FnChkStoredCode(ByVal strUnqID As String, ByVal strXML As String) As String()
        If FnStored(strUnqID, strXML) Is Nothing Then Return FnRefuse("V025")
        Return DAComCon.FuncResult("-1")
    End Function
End Class
End Namespace
