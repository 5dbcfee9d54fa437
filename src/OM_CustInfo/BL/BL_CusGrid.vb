Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_CustInfo
''' <summary>
''' The check of a customer's grid screen (sources of income, expenses, ...) on the customer it is
''' saved for: the director screen's check of the stored rows, on a customer of the customer master.
''' </summary>
Public MustInherit Class BL_CusGrid
    Inherits CUS.BL.clsBL_CusDirDet
    Private ReadOnly CusTable As String

    ''' <summary>
    ''' The check on table strTable, whose customer the screen XML holds with BrID in its table
    ''' strBrTable and CusId in strCusTable.
    ''' </summary>
    Protected Sub New(ByVal strTable As String, ByVal strBrTable As String, ByVal strCusTable As String)
        MyBase.New(strTable, strBrTable, strCusTable)
        CusTable = strCusTable
    End Sub

    ''' <summary>
    ''' "0" with an ERRMSG holding message strMsgID (the caption of CusId filled in).
    ''' </summary>
    Protected Function FnRefuse(ByVal strMsgID As String, ByVal strTable As String, ByVal strCol As String) As String()
        Return DAComCon.FuncResult("0", objXMLMsg.FuncAppendMessage("", strMsgID, "VALIDATION", objXMLMsg.FnGetMsg(strMsgID, "en-US", strCol, strTable, ScrXmlCaption), strCol))
    End Function

    ''' <summary>
    ''' "-1" when nothing is stored for the customer, "1" when its grid was approved (a change may
    ''' wait); "0" with an ERRMSG in (1): V025 when the customer is not in the customer master
    ''' (CUS_tCusMst) of its branch, V017 when its grid waits for approval as new.
    ''' </summary>
    Public Overrides Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim arrAcct() As String = FnAcct(strXML)
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM CUS_tCusMst WHERE BrID = @Br AND CusID = @Cus", "@Br", arrAcct(0), "@Cus", arrAcct(1))) = 0 Then
            Return FnRefuse("V025", CusTable, "CusId")
        End If
        Dim strState As String = FnAcctState(strUnqID, strXML)
        If strState = "0" Then Return FnRefuse("V017", CusTable, "CusId")
        Return DAComCon.FuncResult(strState, "")
    End Function
End Class
End Namespace
