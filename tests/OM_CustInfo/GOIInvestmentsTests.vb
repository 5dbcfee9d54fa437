Imports Xunit

''' <summary>
''' The GOI investment screen, OM_GOIInvestments, through the start. Each test has its own
''' evDateTime.
''' </summary>
Public Class GOIInvestmentsTests
    ''' <summary>
    ''' Screen class name given to Job by Run.
    ''' </summary>
    Private Const Scr As String = "OM_GOIInvestments"
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own tick-based
    ''' evDateTime, shared by all of that test's calls.
    ''' </summary>
    Private ReadOnly Stamp As String = "evDateTime=" & DateTime.Now.Ticks

    Public Sub New()
        FreshDB()
    End Sub

    ''' <summary>
    ''' Stamp goes first, followed by the caller's overrides. strTag is the operation tag and
    ''' strMethod is the screen method Job calls.
    ''' </summary>
    Private Function Run(ByVal strMethod As String, ByVal strTag As String, ParamArray arrSet() As String) As String()
        Return Job(Scr, "goiinvest_new.xml", strMethod, strTag, {Stamp}.Concat(arrSet).ToArray())
    End Function

    <Fact>
    Public Sub InvestmentSavedApprovedAndFetched()
        ' A save with tag NC answers P006. An approval by the same user answers P008 and leaves
        ' Approve at N. Only CHECKER's approval turns it to Y and empties TT_tUnAuth.
        Assert.Equal("P006", MessageIDs(Run("FnSetToDB", "NC")(1)))
        Assert.Equal("P008", MessageIDs(Run("FnSetToDB", "A")(1)))
        Assert.Equal("N", Query("SELECT Approve FROM INV_tGOIInvestments WHERE AcctID = '1'"))
        Assert.StartsWith("P003", MessageIDs(Run("FnSetToDB", "A", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y", Query("SELECT Approve FROM INV_tGOIInvestments WHERE AcctID = '1'"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
        ' Saving the same account again after approval answers 0 with P020 and queues nothing.
        Dim arrRes() As String = Run("FnSetToDB", "NC")
        Assert.Equal("0|P020|0", arrRes(0) & "|" & MessageIDs(arrRes(1)) & "|" & Query("SELECT COUNT(*) FROM TT_tUnAuth"))
        ' The blank BookValue override is refilled by the fetch with the stored 10125000.
        arrRes = Run("FnFetchFrmDB", "M", "TBLCONTROL/BookValue=")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("10125000", Field(arrRes(1), "TBLCONTROL/BookValue"))
    End Sub

    <Fact>
    Public Sub AccountsAreNumberedFromSequenceGOI()
        Assert.Equal("1", Field(Run("FnFetchFrmDB", "N", "TBLCONTROL/AcctID=")(1), "TBLCONTROL/AcctID"))
        Run("FnSetToDB", "NC")
        Assert.Equal("2", Field(Run("FnFetchFrmDB", "N", "TBLCONTROL/AcctID=")(1), "TBLCONTROL/AcctID"))
        Assert.Equal("P020", MessageIDs(Run("FnSetToDB", "NC")(1)))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM INV_tGOIInvestments"))
    End Sub

    <Fact>
    Public Sub ChangeWaitsUntilApprovedAndNewRecordIsRejected()
        Run("FnSetToDB", "NC")
        Run("FnSetToDB", "A", "evUsrId=CHECKER")
        Assert.Equal("P001", MessageIDs(Run("FnSetToDB", "MC", "TBLCONTROL/BookValue=10100000")(1)))
        Assert.Equal("10125000", Query("SELECT BookValue FROM INV_tGOIInvestments"))
        Assert.Equal("V194", MessageIDs(Run("FnFetchFrmDB", "M")(1)))
        Run("FnSetToDB", "A", "evUsrId=CHECKER")
        Assert.Equal("10100000", Query("SELECT BookValue FROM INV_tGOIInvestments"))
        ' A new account 2 rejected by CHECKER answers P004 and leaves no row for AcctID 2.
        ' Deleting it afterwards answers E001.
        Run("FnSetToDB", "NC", "TBLCONTROL/AcctID=2")
        Assert.Equal("P004", MessageIDs(Run("FnSetToDB", "R", "TBLCONTROL/AcctID=2", "evUsrId=CHECKER")(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM INV_tGOIInvestments WHERE AcctID = '2'"))
        Assert.Equal("E001", MessageIDs(Run("FnDeleteFrmDB", "D", "TBLCONTROL/AcctID=2")(1)))
    End Sub
End Class
