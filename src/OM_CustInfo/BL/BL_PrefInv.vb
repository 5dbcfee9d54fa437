Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_CustInfo
''' <summary>
''' The checks of OM_PrefInv on the customer whose preferred investment types it saves (table
''' CUS_tMemPrefInvestments) and on the types of its grid.
''' </summary>
Public Class BL_PrefInv
    Inherits BL_CusGrid

    Public Sub New()
        MyBase.New("CUS_tMemPrefInvestments", "CUS_tCusMst", "CUS_tMemPrefInvestments")
    End Sub

    ''' <summary>
    ''' "-1" when every row of the grid TBLCONTROL/Address_GrdXml names (InvShrtDescr) a preferred
    ''' investment that was approved in CUS_tPrefInvestments; else "0" with the screen XML and
    ''' message V002 for each other row in (1), the reply the screen gives.
    ''' </summary>
    Public Function FnRecordValidation(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim colEnt() As Collection = Nothing
        Dim dsScr As DataSet = Nothing
        Dim strErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(strXML, colEnt, dsScr, strErrMsg, ScrXmlSchema)
        Dim strStatus As String = "-1"
        Dim dsGrid As DataSet = objTdll.FnXMLToDS(Convert.ToString(dsScr.Tables("TBLCONTROL").Rows(0)("Address_GrdXml")))
        For Each drRow As DataRow In If(dsGrid.Tables.Count = 0, New DataRow() {}, dsGrid.Tables(0).Select())
            Dim strInv As String = If(drRow.Table.Columns.Contains("InvShrtDescr"), Convert.ToString(drRow("InvShrtDescr")), "")
            If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM CUS_tPrefInvestments WHERE InvShrtDescr = @Inv AND Approve IN ('Y', 'M')", "@Inv", strInv)) > 0 Then Continue For
            strStatus = "0"
            Dim strMsg As String = objXMLMsg.FnGetMsg("V002", "en-US", "InvShrtDescr", "CUS_tPrefInvestments", ScrXmlCaption) & ": " & strInv
            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "VALIDATION", strMsg, "InvShrtDescr")
        Next
        Return DAComCon.FuncResult(strStatus, If(strStatus = "0", objXMLMsg.FuncSetXMLString(colEnt, dsScr, strErrMsg), strXML))
    End Function
End Class
End Namespace
