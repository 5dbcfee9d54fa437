Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.BL
''' <summary>
''' The check of the customer director screen on the account (BrID, CusID) whose directors it sets.
''' </summary>
Public Class clsBL_CusDirDet
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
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

    ''' <summary>
    ''' "1" when the account has directors that were approved (a change may wait); "0" when its
    ''' directors wait for approval as a new record, with the screen XML and message V017 in (1);
    ''' "-1" when it has none, with the screen XML in (1).
    ''' </summary>
    Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim arrRes(2) As String
        Dim drAcct As DataRow = objTdll.FnXMLTableToDS(strXML, "SAM_tCustDirectorAcctLink").Tables(0).Rows(0)
        Dim dsCnt As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT COUNT(*) AS Total, SUM(Approve IN ('Y', 'M')) AS Approved FROM SAM_tCustDirectorAcctLink WHERE BrID = @Br AND CusID = @Cus",
                                                     "@Br", drAcct("BrID"), "@Cus", drAcct("CusID"))
        Dim drCnt As DataRow = dsCnt.Tables(0).Rows(0)
        arrRes(1) = strXML
        If drCnt("Total") = "0" Then
            arrRes(0) = "-1"
        ElseIf drCnt("Approved") <> "0" Then
            arrRes(0) = "1"
        Else
            Dim colEnt() As Collection = Nothing
            Dim dsScr As DataSet = Nothing
            Dim strErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(strXML, colEnt, dsScr, strErrMsg, _ScrXmlSchema)
            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "VALIDATION", objTdll.FNReadResource("V017", "en-US", "MSG"))
            arrRes(0) = "0"
            arrRes(1) = objXMLMsg.FuncSetXMLString(colEnt, dsScr, strErrMsg)
        End If
        Return arrRes
    End Function
End Class
End Namespace
