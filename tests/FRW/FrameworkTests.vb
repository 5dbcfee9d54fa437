Imports System.Data
Imports Xunit
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDeveloper

''' <summary>
''' The rules the framework carries for every screen.
''' </summary>
Public Class FrameworkTests
    Implements IDisposable
    ''' <summary>
    ''' Single connection named "T", opened in the constructor and closed in Dispose. Every
    ''' framework call below passes that name.
    ''' </summary>
    Private ReadOnly objTxn As New DAComCon
    ''' <summary>
    ''' Used by Value to parse XML replies into a DataSet.
    ''' </summary>
    Private ReadOnly objTdll As New StrManip

    Public Sub New()
        FreshDB()
        ' The database is reset before this connection is opened.
        objTxn.FuncCreateConnection("T", New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
    End Sub

    ''' <summary>
    ''' Xunit calls Dispose after each test because the class implements IDisposable, so every test
    ''' closes its connection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        objTxn.FuncCloseConnection("T")
    End Sub

    ''' <summary>
    ''' Reads column strCol from the first row of the first table parsed from the reply. Rows(0)
    ''' fails on an empty reply, which is why the draft test counts rows instead.
    ''' </summary>
    Private Function Value(ByVal strXML As String, ByVal strCol As String) As String
        Return objTdll.FnXMLToDS(strXML).Tables(0).Rows(0)(strCol)
    End Function

    <Fact>
    Public Sub SequenceShowsTheNextNumberAndTakesItOnce()
        Dim objSeq As New DAComCon_SeqCreator
        ' GetNextValue only shows the next number: two calls for AGNTID in branch 01 both give 1.
        Assert.Equal("1", Value(objSeq.GetNextValue("T", "AGNTID", "01"), "Value"))
        Assert.Equal("1", Value(objSeq.GetNextValue("T", "AGNTID", "01"), "Value"))
        ' Taking 1 the first time answers Changed 0 with Value 1. Asking for 1 again answers
        ' Changed 1 with Value 2, because 1 is already taken.
        Dim strFirst As String = objSeq.SetNextValue("T", "1", "AGNTID", "", "01")
        Assert.Equal("0|1", Value(strFirst, "Changed") & "|" & Value(strFirst, "Value"))
        Dim strTaken As String = objSeq.SetNextValue("T", "1", "AGNTID", "", "01")
        Assert.Equal("1|2", Value(strTaken, "Changed") & "|" & Value(strTaken, "Value"))
        ' Branch 02 counts on its own and still starts at 1.
        Assert.Equal("1", Value(objSeq.GetNextValue("T", "AGNTID", "02"), "Value"))
        ' A sequence that was never set up has an empty current value. InitializeSeqProperties
        ' with 100 and 10 makes its next value 100.
        Assert.Equal("", objSeq.GetCurrentValue("T", "OTHER"))
        objSeq.InitializeSeqProperties("T", "OTHER", 100, 10)
        Assert.Equal("100", Value(objSeq.GetNextValue("T", "OTHER"), "Value"))
    End Sub

    <Fact>
    Public Sub QueueHoldsTheLastSavePerKeyAndMenusMayNeedNoApproval()
        Dim objUna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        ' The first insert for menu M1 and key 01|9 answers -1. A second insert for the same menu
        ' and key answers queue id 1, and fetching id 1 shows the newer XML.
        Assert.Equal("-1", objUna.FnInsertUnAuth("T", "M1", "01|9", "01", "", "MAKER", "", "<a />")(0))
        Assert.Equal("1", objUna.FnInsertUnAuth("T", "M1", "01|9", "01", "", "MAKER", "", "<b />")(1))
        Assert.Equal("<b />", Value(objUna.FnGETUnAuth("T", "1")(1), "XMLData"))
        ' An update of the existing key answers -1 and replaces the XML. An update of key 01|8,
        ' which is not queued, answers 0.
        Assert.Equal("-1", objUna.FnUpdateUnAuth("T", "M1", "01|9", "01", "", "<c />", "MAKER", "")(0))
        Assert.Equal("<c />", Value(objUna.FnGETUnAuth("T", "1")(1), "XMLData"))
        Assert.Equal("0", objUna.FnUpdateUnAuth("T", "M1", "01|8", "01", "", "<c />", "MAKER", "")(0))
        ' Reject answers -1, and afterwards fetching the same menu and key answers 0.
        Assert.Equal("-1", objUna.FnReject("T", "M1", "01|9", "01")(0))
        Assert.Equal("0", objUna.FnFetchFrmUnAuth("T", "M1", "01|9", "01")(0))
        ' M1 with no TT_tMenuApprv row answers -1. Once M1 is listed there with N, it answers 0.
        Assert.Equal("-1", objUna.FnChkApprv("T", "M1")(0))
        objTxn.FuncExecNonQuery("T", "INSERT INTO TT_tMenuApprv VALUES ('M1', 'N')")
        Assert.Equal("0", objUna.FnChkApprv("T", "M1")(0))
    End Sub

    <Fact>
    Public Sub RollbackUndoesTheTransactionOnly()
        ' Row 02 is inserted outside the transaction and survives. Row 03 is rolled back. A count
        ' of 2 means one SAM_tBrMst row was already there besides 02.
        objTxn.FuncExecNonQuery("T", "INSERT INTO SAM_tBrMst (BrID, BrName) VALUES ('02', 'Before')")
        objTxn.FuncBeginTransaction("T", DAComCon.UdtTransactionLevel.ReadCommitted)
        objTxn.FuncExecNonQuery("T", "INSERT INTO SAM_tBrMst (BrID, BrName) VALUES ('03', 'Inside')")
        objTxn.FuncRollbackTransaction("T")
        Assert.Equal("2", Query("SELECT COUNT(*) FROM SAM_tBrMst"))
    End Sub

    <Fact>
    Public Sub MessagesAreAppendedByKindWithParameters()
        Dim objMsg As New clsXMLMessage
        ' FnAssgnMsgParam fills "Account" into V002's fr-FR resource text. FuncAppendMessage wraps
        ' it in an Error element, and the PROCESS kind goes into a Process element carrying its
        ' CTRLID.
        Dim strMsg As String = objMsg.FuncAppendMessage("", "V002", "ERROR", clsXMLMessage.FnAssgnMsgParam("Account", objTdll.FNReadResource("V002", "fr-FR", "MSG")))
        strMsg = objMsg.FuncAppendMessage(strMsg, "P001", "PROCESS", "saved", "Acctid")
        Assert.Equal("<ERRMSG><Error><ID>V002</ID><CTRLID></CTRLID><MSGVALUE>Account is not valid</MSGVALUE></Error>" &
                     "<Process><ID>P001</ID><CTRLID>Acctid</CTRLID><MSGVALUE>saved</MSGVALUE></Process></ERRMSG>", strMsg)
        ' The parameters are split on '|' and fill {0} and {1} in order.
        Assert.Equal("a then b", clsXMLMessage.FnAssgnMsgParam("a|b", "{0} then {1}"))
        ' Returns the caption text when one is found for the field, and falls back to the field
        ' name itself when the captions hold none.
        Assert.Equal("Agent No", clsXMLMessage.FnReadCaption("<CAPTIONS><SAM_tDSAgentMst><AGENTID>Agent No</AGENTID></SAM_tDSAgentMst></CAPTIONS>", " ", "AGENTID"))
        Assert.Equal("OTHER", clsXMLMessage.FnReadCaption("<CAPTIONS />", "T", "OTHER"))
    End Sub

    <Fact>
    Public Sub EntityValuesIgnoreCaseAndKeepTheirOrder()
        Dim objMsg As New clsXMLMessage
        Dim objGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim colnEnt() As Collection = Nothing
        Dim dsScr As DataSet = Nothing
        ' Splits the screen XML into the ENTITY values in colnEnt and the DETAIL section in dsScr.
        objMsg.FuncGetXMLString("<SCREEN><ENTITY><evBrId>01</evBrId><evUsrId>ADM</evUsrId></ENTITY><DETAIL><T><A>1</A></T></DETAIL></SCREEN>", colnEnt, dsScr, "")
        ' Lookups ignore case: EVBRID finds evBrId. A missing name gives an empty string.
        Assert.Equal("01", objGen.FnRtnEntColValue(colnEnt, "EVBRID"))
        Assert.Equal("", objGen.FnRtnEntColValue(colnEnt, "evMissing"))
        ' Changing an existing value keeps its element name and position. An unknown name is
        ' appended last, as the expected XML shows.
        objGen.FnChngEntColValues(colnEnt, "EVBRID", "02")
        objGen.FnChngEntColValues(colnEnt, "evNew", "x")
        Assert.Equal("<SCREEN><ENTITY><evBrId>02</evBrId><evUsrId>ADM</evUsrId><evNew>x</evNew></ENTITY>", objMsg.FuncSetXMLString(colnEnt, Nothing, "").Replace("<ERRMSG /></SCREEN>", ""))
        Assert.Equal("DETAIL", dsScr.DataSetName)
        Assert.Equal("1", CStr(dsScr.Tables("T").Rows(0)("A")))
    End Sub

    <Fact>
    Public Sub DraftIsSavedChangedAndRemoved()
        Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        ' Element 1 of the insert reply is the draft's key, which every later draft call uses.
        Dim strPK As String = objDraft.FnInsertDraft("T", "SCR", "K", "01", "", "<a />", "MAKER", "")(1)
        objDraft.FnUpdateDraft("T", strPK, "", "<b />", "MAKER", "")
        Assert.Equal("<b />", Value(objDraft.FnGetDraft("T", strPK)(1), "XMLData"))
        Assert.Equal("-1", objDraft.FnDeleteDraft("T", strPK)(0))
        ' After the delete, FnGetDraft for the same key yields a table with no rows.
        Assert.Equal(0, objTdll.FnXMLToDS(objDraft.FnGetDraft("T", strPK)(1)).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub StartRefusesAMethodTheScreenHasNot()
        Dim strFile As String = IO.Path.Combine(AppContext.BaseDirectory, "examples", "cusdirdet_new.xml")
        ' Main returns 1 when asked to run a method the named screen class does not have.
        Assert.Equal(1, WELNONO.Program.Main({"clsOM_CusDirDet", "FnRtnListItem", strFile, "X"}))
    End Sub
End Class
