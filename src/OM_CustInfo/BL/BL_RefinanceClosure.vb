Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_CustInfo
''' <summary>
''' The check of a refinance claim closure (OM_RefinanceClosure) before it is fetched or saved.
''' </summary>
Public Class BL_RefinanceClosure
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' For the screen XML's refinance (SAM_tClaim RefiId, TBLCONTROL OprBrID): "0" with V002 on
    ''' RefiId when it is blank; "1" when a closure of it waits for approval under the menu (evMnuId)
    ''' or its claim is closed; else "-1" (a new closure).
    ''' </summary>
    Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim strRefi As String = Convert.ToString(objTdll.FnXMLTableToDS(strXML, "SAM_tClaim").Tables(0).Rows(0)("RefiId"))
        Dim drEnt As DataRow = objTdll.FnXMLTableToDS(strXML, "ENTITY").Tables(0).Rows(0)
        If strRefi = "" Then
            Return DAComCon.FuncResult("0", objXMLMsg.FuncAppendMessage("", "V002", "VALIDATION", objXMLMsg.FnGetMsg("V002", drEnt("evUsrBrwLang"), "RefiId", "SAM_tClaim", ScrXmlCaption), "RefiId"))
        End If
        Dim strKey As String = objTdll.FnXMLTableToDS(strXML, "TBLCONTROL").Tables(0).Rows(0)("OprBrID") & "|" & strRefi
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT (SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = @Mnu AND KeyVal = @Key) + (SELECT COUNT(*) FROM SAM_tClaim WHERE RefiID = @Refi AND Closed = 'Y')",
                                                     "@Mnu", drEnt("evMnuId"), "@Key", strKey, "@Refi", strRefi)
        Return DAComCon.FuncResult(If(CLng(objCnt) > 0, "1", "-1"))
    End Function
End Class
End Namespace
