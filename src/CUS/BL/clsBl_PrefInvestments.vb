Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.BL
''' <summary>
''' The checks of the preferred investment screen on its short description (InvShrtDescr). Each
''' answers "-1" when the record may go on, or "0" with an ERRMSG holding the message.
''' </summary>
Public Class clsBl_PrefInvestments
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private Const TableName As String = "CUS_tPrefInvestments"
    Private _ScrXmlSchema, _ScrXmlCaption As String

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

    Private Function FnResult(ByVal strStatus As String, Optional ByVal strValue As String = "") As String()
        Dim arrRes(2) As String
        arrRes(0) = strStatus
        arrRes(1) = strValue
        Return arrRes
    End Function

    ''' <summary>
    ''' "0" with message strMsgID, the caption of InvShrtDescr filled in.
    ''' </summary>
    Private Function FnRefuse(ByVal strMsgID As String) As String()
        Dim strMsg As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, TableName, "InvShrtDescr"),
                                                                                     objTdll.FNReadResource(strMsgID, "en-US", "MSG"))
        Return FnResult("0", objXMLMsg.FuncAppendMessage("", strMsgID, "VALIDATION", strMsg, "InvShrtDescr"))
    End Function

    ''' <summary>
    ''' The Approve of the stored record with the screen's short description; Nothing when none.
    ''' </summary>
    Private Function FnStored(ByVal strXML As String, ByVal strUnqID As String) As Object
        Dim strCode As String = objTdll.FnXMLTableToDS(strXML, TableName).Tables(0).Rows(0)("InvShrtDescr")
        Return objTxn.FuncExecScalar(strUnqID, "SELECT Approve FROM " & TableName & " WHERE InvShrtDescr = @K", "@K", strCode)
    End Function

    ''' <summary>
    ''' A new record: "0" with P009 when one with the short description waits for approval, with
    ''' V023 when one is approved.
    ''' </summary>
    Public Function FnChkInsIShrtDescr(ByVal strXML As String, ByVal strUnqID As String) As String()
        Dim objState As Object = FnStored(strXML, strUnqID)
        If objState Is Nothing Then Return FnResult("-1")
        If CStr(objState) = "N" Then Return FnRefuse("P009")
        Return FnRefuse("V023")
    End Function

    ''' <summary>
    ''' An existing record: "0" with V025 when there is none with the short description.
    ''' </summary>
    Public Function FnChkModShrtDescr(ByVal strXML As String, ByVal strUnqID As String) As String()
        If FnStored(strXML, strUnqID) Is Nothing Then Return FnRefuse("V025")
        Return FnResult("-1")
    End Function
End Class
End Namespace
