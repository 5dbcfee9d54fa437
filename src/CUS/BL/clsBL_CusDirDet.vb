Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.BL
''' <summary>
''' The check of the customer director screen on the account (BrID, CusID) whose directors it sets.
''' </summary>
Public Class clsBL_CusDirDet
    Protected ReadOnly objTxn As New DAComCon
    Protected ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Protected ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private ReadOnly AcctTable, BrTable, CusTable As String
    Private _ScrXmlSchema, _ScrXmlCaption As String

    Public Sub New()
        Me.New("SAM_tCustDirectorAcctLink", "SAM_tCustDirectorAcctLink", "SAM_tCustDirectorAcctLink")
    End Sub

    ''' <summary>
    ''' The check on the rows of table strTable (keyed by BrID and CusID) of the account whose BrID the
    ''' screen XML holds in its table strBrTable and whose CusID in strCusTable.
    ''' </summary>
    Protected Sub New(ByVal strTable As String, ByVal strBrTable As String, ByVal strCusTable As String)
        AcctTable = strTable
        BrTable = strBrTable
        CusTable = strCusTable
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
    ''' The screen's account: BrID and CusID.
    ''' </summary>
    Protected Function FnAcct(ByVal strXML As String) As String()
        Return {objTdll.FnXMLTableToDS(strXML, BrTable).Tables(0).Rows(0)("BrID"), objTdll.FnXMLTableToDS(strXML, CusTable).Tables(0).Rows(0)("CusID")}
    End Function

    ''' <summary>
    ''' "-1" when the account has no rows, "1" when rows of it were approved (a change may wait), "0"
    ''' when its rows wait for approval as a new record.
    ''' </summary>
    Protected Function FnAcctState(ByVal strUnqID As String, ByVal strXML As String) As String
        Dim arrAcct() As String = FnAcct(strXML)
        Dim dsCnt As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT COUNT(*) AS Total, SUM(Approve IN ('Y', 'M')) AS Approved FROM " & AcctTable & " WHERE BrID = @Br AND CusID = @Cus",
                                                     "@Br", arrAcct(0), "@Cus", arrAcct(1))
        Dim drCnt As DataRow = dsCnt.Tables(0).Rows(0)
        If drCnt("Total") = "0" Then Return "-1"
        Return If(drCnt("Approved") <> "0", "1", "0")
    End Function

    ''' <summary>
    ''' "1" when the account has directors that were approved (a change may wait); "0" when its
    ''' directors wait for approval as a new record, with the screen XML and message V017 in (1);
    ''' "-1" when it has none, with the screen XML in (1).
    ''' </summary>
    Public Overridable Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim arrRes(2) As String
        arrRes(0) = FnAcctState(strUnqID, strXML)
        arrRes(1) = strXML
        If arrRes(0) = "0" Then
            Dim colEnt() As Collection = Nothing
            Dim dsScr As DataSet = Nothing
            Dim strErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(strXML, colEnt, dsScr, strErrMsg, _ScrXmlSchema)
            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "VALIDATION", objTdll.FNReadResource("V017", "en-US", "MSG"))
            arrRes(1) = objXMLMsg.FuncSetXMLString(colEnt, dsScr, strErrMsg)
        End If
        Return arrRes
    End Function
End Class
End Namespace
