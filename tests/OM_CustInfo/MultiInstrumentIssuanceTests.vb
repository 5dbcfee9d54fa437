Imports Xunit

''' <summary>
''' The issue of several drafts at a time, OM_MultiInstrumentIssuance, through the start.
''' </summary>
Public Class MultiInstrumentIssuanceTests
    ''' <summary>
    ''' Screen class name used by Save, Fetch and the delete call.
    ''' </summary>
    Private Const Scr As String = "OM_MultiInstrumentIssuance"

    Public Sub New()
        FreshDB()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("multiinstrument_new.xml", arrSet), "false")
    End Function

    Private Function Fetch(ParamArray arrSet() As String) As String()
        ' Unlike the other screens' Fetch helpers, this one passes "false" as a last argument.
        Return [Call](Scr, "FnFetchFrmDB", Request("multiinstrument_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub DraftsArePostedOnApproval()
        Dim arrRes() As String = Save("TBLCONTROL/DataGrid_GrdXml=" & Field(Request("multiinstrument_new.xml"), "DataGrid_GrdXml").Replace("City Water", "Water &lt; 5"))
        Assert.Equal("-1|P006", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ' Both drafts are stored under InsgrpID 1 waiting with N, and nothing is journalled before
        ' approval.
        Assert.Equal("2 N|0|Water < 5 Board", Query("SELECT COUNT(*) || ' ' || MAX(Approve) || '|' || (SELECT COUNT(*) FROM FAS_tJournal) || '|' || MAX(Favouring) FROM SAM_tMultiTransactions WHERE InsgrpID = '1'"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        ' Approval journals each draft as a debit and a credit. The debits 2500 + 1200 equal the
        ' credits of 3700, and printf('%g') drops trailing zeros.
        Assert.Equal("D 1 2500 DRAFT|D 1 1200 DRAFT|C 1 2500 DDPAYABLE|C 2 1200 DDPAYABLE",
                     Query("SELECT group_concat(DrCr || ' ' || AcctID || ' ' || printf('%g', Amount) || ' ' || Purpose, '|') FROM FAS_tJournal"))
        ' A V fetch returns the grid, including the second draft's Favouring.
        Dim strView As String = Fetch("evOprtnTag=V")(1)
        Assert.Contains("Favouring=""State Electricity Board""", Field(strView, "DataGrid_GrdXml"))
    End Sub

    <Fact>
    Public Sub IssuesAreNumberedAndOnlyWaitingOnesChange()
        Save()
        ' With one issue saved, the N fetch offers issue group 2.
        Assert.Equal("2", Field(Fetch("evOprtnTag=N")(1), "SAM_tMultiTransactions/InsgrpID"))
        Save("SAM_tMultiTransactions/InsgrpID=2")
        ' Rejecting issue 2 with evMnuId=HM19 answers 0 with E001. Without that override the same
        ' rejection answers P004.
        Dim arrRes() As String = Save("evOprtnTag=R", "evUsrId=CHECKER", "evMnuId=HM19", "SAM_tMultiTransactions/InsgrpID=2")
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("P004", MessageIDs(Save("evOprtnTag=R", "evUsrId=CHECKER", "SAM_tMultiTransactions/InsgrpID=2")(1)))
        ' Approval then affects only issue 1. group_concat's comma separator is swapped for '|' to
        ' give "1 Y|2 R".
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("1 Y|2 R", Query("SELECT group_concat(DISTINCT InsgrpID || ' ' || Approve) FROM SAM_tMultiTransactions").Replace(",", "|"))
        ' Each of these Fetch calls is made twice, once for the status and once for the message.
        ' An M fetch answers 0 with V194, and an N fetch for branch 99 answers 0 with V012.
        Assert.Equal("0|V194", Fetch("evOprtnTag=M")(0) & "|" & MessageIDs(Fetch("evOprtnTag=M")(1)))
        Assert.Equal("0|V012", Fetch("evOprtnTag=N", "TBLCONTROL/OprBrID=99")(0) & "|" & MessageIDs(Fetch("evOprtnTag=N", "TBLCONTROL/OprBrID=99")(1)))
    End Sub

    <Fact>
    Public Sub SaveOfAStoredIssueFailsAndDeleteAnswersDone()
        ' Saving a stored issue again answers 0 with E001 and leaves one queue entry. The delete
        ' still answers -1 with P002.
        Save()
        Dim arrRes() As String = Save()
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
        arrRes = [Call](Scr, "FnDeleteFrmDB", Request("multiinstrument_new.xml", "evOprtnTag=D"), "false")
        Assert.Equal("-1|P002", arrRes(0) & "|" & MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub NewIssueShowsTheDraftNumberAfterTheLastIssued()
        ' The N fetch offers draft number 1 at first. After drafts 101 and 102 are saved, it
        ' offers 103, one past the highest draft number issued.
        Assert.Equal("1", Field(Fetch("evOprtnTag=N")(1), "SAM_tMultiTransactions/CheqNo"))
        Save("TBLCONTROL/DataGrid_GrdXml=<NewDataSet><ITEMDET InstNo=""101"" AcctID=""1"" Favouring=""City Water Board"" PayableAt=""Pune"" Amount=""2500"" />" &
             "<ITEMDET InstNo=""102"" AcctID=""1"" Favouring=""State Electricity Board"" PayableAt=""Mumbai"" Amount=""1200"" /></NewDataSet>")
        Assert.Equal("103", Field(Fetch("evOprtnTag=N")(1), "SAM_tMultiTransactions/CheqNo"))
    End Sub
End Class
