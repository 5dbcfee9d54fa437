Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_CustInfo
''' <summary>
''' The checks of the branch premises screen (OM_BranchDetl) before it shows a branch's premises. Each
''' answers "-1" when the screen may go on, else "0" with the screen XML carrying the message.
''' </summary>
Public Class BL_BranchDetl
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' "-1" when fnGoOn finds that the screen may go on with its branch id (BrId of the first table of
    ''' screen XML strXML); else "0" with that screen XML carrying message strMsgID.
    ''' </summary>
    Private Function FnCheck(ByVal strXML As String, ByVal strMsgID As String, ByVal fnGoOn As Func(Of String, Boolean)) As String()
        Dim colEnt() As Collection = Nothing
        Dim dsScr As DataSet = Nothing
        Dim strMsg As String = ""
        objXMLMsg.FuncGetXMLString(strXML, colEnt, dsScr, strMsg)
        If fnGoOn(Convert.ToString(dsScr.Tables(0).Rows(0)("BrId"))) Then Return DAComCon.FuncResult("-1")
        strMsg = objXMLMsg.FuncAppendMessage(strMsg, strMsgID, "VALIDATION", objXMLMsg.FnGetMsg(strMsgID, "en-US", "BrID", dsScr.Tables(0).TableName, ScrXmlCaption), "BrID")
        Return DAComCon.FuncResult("0", objXMLMsg.FuncSetXMLString(colEnt, dsScr, strMsg))
    End Function

    ''' <summary>
    ''' The branch id is given: else V002.
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnCheck(strXML, "V002", Function(strBrID) strBrID <> "")
    End Function

    ''' <summary>
    ''' The branch has premises stored: else V025.
    ''' </summary>
    Public Function FnChkExists(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnCheck(strXML, "V025", Function(strBrID) CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tBranchDetl WHERE BrID = @Br", "@Br", strBrID)) > 0)
    End Function
End Class
End Namespace
