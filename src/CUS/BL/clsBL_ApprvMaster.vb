Namespace CUS.BL
''' <summary>
''' The checks of a customer setup screen on the key of its master table (clsDAL_ApprvMaster). Each
''' takes the screen XML and answers "-1" with the request's ERRMSG when the operation may go on, "0"
''' with that ERRMSG and the check's message added when it may not.
''' </summary>
Public MustInherit Class clsBL_ApprvMaster
    Private ReadOnly objDAL As WELNONO.CUS.DAL.clsDAL_ApprvMaster
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private ReadOnly objGen As New WELNONO.WELNONOGEN.clsWELNONOGEN

    ''' <summary>
    ''' The checks on the table and key of objMaster, whose records they read.
    ''' </summary>
    Protected Sub New(ByVal objMaster As WELNONO.CUS.DAL.clsDAL_ApprvMaster)
        objDAL = objMaster
    End Sub

    ''' <summary>
    ''' The screen schema, used when the screen XML is read.
    ''' </summary>
    Public Property ScrXmlSchema As String
    ''' <summary>
    ''' The screen captions; a message names the key by its caption.
    ''' </summary>
    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' Runs the check: reads the key and the state of its record ("" when there is none), and
    ''' answers "-1", or "0" with the message that fnRefuse gives for that state ("" to let it go).
    ''' </summary>
    Protected Function FnCheck(ByVal strUnqID As String, ByVal strXML As String, ByVal fnRefuse As Func(Of String, String)) As String()
        Dim Coln() As Collection = Nothing, dsScr As DataSet = Nothing, strErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(strXML, Coln, dsScr, strErrMsg, ScrXmlSchema)
        Dim strKey As String = dsScr.Tables(objDAL.TableName).Rows(0)(objDAL.KeyCol)
        Dim arrStat() As String = objDAL.FnFetchRecStatus(strUnqID, strKey)
        Dim strState As String = If(arrStat(0) = "-1", CStr(objTdll.FnXMLToDS(arrStat(1)).Tables(0).Rows(0)("SendToEdit")), "")
        Dim strMsgID As String = fnRefuse(strState)
        Dim arrRes(2) As String
        arrRes(0) = If(strMsgID = "", "-1", "0")
        arrRes(1) = strErrMsg
        If strMsgID <> "" Then
            Dim strText As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, objDAL.TableName, objDAL.KeyCol),
                                                                                             objTdll.FNReadResource(strMsgID, objGen.FnRtnEntColValue(Coln, "evUsrBrwLang"), "MSG"))
            arrRes(1) = objXMLMsg.FuncAppendMessage(strErrMsg, strMsgID, "VALIDATION", strText, objDAL.KeyCol)
        End If
        Return arrRes
    End Function

    ''' <summary>
    ''' A new record: refused with V023 when the key exists, P009 when a new record of it is still
    ''' waiting for approval.
    ''' </summary>
    Protected Function FnChkInsKey(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnCheck(strUnqID, strXML, Function(s) If(s = "", "", If(s = "N", "P009", "V023")))
    End Function

    ''' <summary>
    ''' Opening a record to change or view it: refused with V025 when the key does not exist, V017
    ''' while it is a new record still waiting for approval.
    ''' </summary>
    Protected Function FnChkModKey(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnCheck(strUnqID, strXML, Function(s) If(s = "", "V025", If(s = "N", "V017", "")))
    End Function

End Class
End Namespace
