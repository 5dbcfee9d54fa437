Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_CustInfo
''' <summary>
''' The checks of the asset screens (OM_Purchase, OM_Asset, OM_Depreciation) on the account of the
''' screen XML (TBLCONTROL BrId, PrdID, AccountID). A refusal answers "0" with the screen XML given
''' and the message added, the caption of the account field filled in.
''' </summary>
Public Class ClsBL_Purchase
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' "0" with the screen XML strXML and message strMsgID on field strCol.
    ''' </summary>
    Private Function FnRefuse(ByVal strXML As String, ByVal strMsgID As String, ByVal strCol As String) As String()
        Return DAComCon.FuncResult("0", objXMLMsg.FuncAddMessage(strXML, "", strMsgID, "VALIDATION", objXMLMsg.FnGetMsg(strMsgID, "en-US", strCol, "TBLCONTROL", ScrXmlCaption), strCol))
    End Function

    ''' <summary>
    ''' The key of the account: "0" with V002 on the first of BrId, PrdID, AccountID that is empty;
    ''' "-1" when all are given.
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drScr As DataRow = objTdll.FnXMLTableToDS(strXML, "TBLCONTROL").Tables(0).Rows(0)
        For Each strCol As String In {"BrId", "PrdID", "AccountID"}
            If Not drScr.Table.Columns.Contains(strCol) OrElse Convert.ToString(drScr(strCol)) = "" Then Return FnRefuse(strXML, "V002", strCol)
        Next
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "-1" when the account is stored; "0" with V025 when it is not.
    ''' </summary>
    Public Function FnChkExists(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drScr As DataRow = objTdll.FnXMLTableToDS(strXML, "TBLCONTROL").Tables(0).Rows(0)
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM FAM_tMasterCreation WHERE BrID = @Br AND PrdID = @Prd AND AccountID = @Acct",
                                                     "@Br", drScr("BrId"), "@Prd", drScr("PrdID"), "@Acct", drScr("AccountID"))
        If CLng(objCnt) = 0 Then Return FnRefuse(strXML, "V025", "AccountID")
        Return DAComCon.FuncResult("-1")
    End Function
End Class
End Namespace
