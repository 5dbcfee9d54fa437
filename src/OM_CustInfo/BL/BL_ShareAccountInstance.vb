Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_CustInfo
''' <summary>
''' The checks of the share account screen on the customer's share account (BrID, CusID of the
''' screen's CUS_tShrAcctMst, kept in CUS_tShrAcctMst). A refusal answers "0" with an ERRMSG.
''' </summary>
Public Class BL_ShareAccountInstance
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' The screen's account row.
    ''' </summary>
    Private Function FnAcct(ByVal strXML As String) As DataRow
        Return objTdll.FnXMLTableToDS(strXML, "CUS_tShrAcctMst").Tables(0).Rows(0)
    End Function

    ''' <summary>
    ''' "0" with message strMsgID, the caption of column strCol filled in.
    ''' </summary>
    Private Function FnRefuse(ByVal strMsgID As String, ByVal strCol As String) As String()
        Dim strMsg As String = objXMLMsg.FnGetMsg(strMsgID, "en-US", strCol, "CUS_tShrAcctMst", ScrXmlCaption)
        Return DAComCon.FuncResult("0", objXMLMsg.FuncAppendMessage("", strMsgID, "VALIDATION", strMsg, strCol))
    End Function

    ''' <summary>
    ''' "-1" when the customer has no share account in the branch, "1" when it has an approved one
    ''' (a change may wait), "0" with P009 when its account waits for approval as a new record.
    ''' </summary>
    Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drAcct As DataRow = FnAcct(strXML)
        Dim objState As Object = objTxn.FuncExecScalar(strUnqID, "SELECT Approve FROM CUS_tShrAcctMst WHERE BrID = @Br AND CusID = @Cus", "@Br", drAcct("BrID"), "@Cus", drAcct("CusID"))
        If objState Is Nothing Then Return DAComCon.FuncResult("-1")
        If Convert.ToString(objState) = "N" Then Return FnRefuse("P009", "CusID")
        Return DAComCon.FuncResult("1")
    End Function

    ''' <summary>
    ''' A new account: "0" with V002 when its product (PrdID) is not an approved share product of
    ''' SAM_tPrdMst, else "-1".
    ''' </summary>
    Public Function FnRecordValidation(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tPrdMst WHERE PrdID = @Prd AND Approve = 'Y'", "@Prd", FnAcct(strXML)("PrdID"))
        If CLng(objCnt) = 0 Then Return FnRefuse("V002", "PrdID")
        Return DAComCon.FuncResult("-1")
    End Function
End Class
End Namespace
