Imports Xunit

''' <summary>
''' The investment transaction screen, OM_TransactionEntry, through the start. Each test has its
''' own evDateTime.
''' </summary>
Public Class TransactionEntryTests
    Private Const Scr As String = "OM_TransactionEntry"
    ''' <summary>
    ''' The ticks are read when xUnit builds the instance for each test, which gives every test its
    ''' own evDateTime; Run puts it ahead of the test's changes.
    ''' </summary>
    Private ReadOnly Stamp As String = "evDateTime=" & DateTime.Now.Ticks

    Public Sub New()
        FreshDB()
    End Sub

    Private Function Run(ByVal strMethod As String, ByVal strTag As String, ParamArray arrSet() As String) As String()
        Return Job(Scr, "transaction_new.xml", strMethod, strTag, {Stamp}.Concat(arrSet).ToArray())
    End Function

    <Fact>
    Public Sub TransactionSavedChangedAndFetched()
        Assert.Equal("-1", Run("FnSetToDB", "NC")(0))
        Assert.Equal("-1", Run("FnSetToDB", "MC", "TBLCONTROL/BookValue=10100000")(0))
        Dim arrRes() As String = Run("FnFetchFrmDB", "M", "TBLCONTROL/BookValue=")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("10100000", Field(arrRes(1), "TBLCONTROL/BookValue"))
    End Sub

    ''' <summary>
    ''' After one save the next number offered is 2, yet repeating the same save answers 0 and the
    ''' table keeps one row.
    ''' </summary>
    <Fact>
    Public Sub AccountsAreNumberedFromSequenceTRANS()
        Run("FnSetToDB", "NC")
        Assert.Equal("2", Field(Run("FnFetchFrmDB", "N", "TBLCONTROL/AcctID=")(1), "TBLCONTROL/AcctID"))
        Assert.Equal("0", Run("FnSetToDB", "NC")(0))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM INV_tTransaction"))
    End Sub

    ''' <summary>
    ''' Queue rows for keys 1 and 2 are added by hand. Deleting account 1 (P002) leaves key 2 alone
    ''' in the queue.
    ''' </summary>
    <Fact>
    Public Sub DeleteRemovesTheAccountsQueueEntries()
        Run("FnSetToDB", "NC")
        Query("INSERT INTO TT_tUnAuth (MnuID, KeyVal, BrID) VALUES ('INV02', '1', '1'), ('INV02', '2', '1')")
        Assert.Equal("P002", MessageIDs(Run("FnDeleteFrmDB", "D")(1)))
        Assert.Equal("2", Query("SELECT group_concat(KeyVal) FROM TT_tUnAuth"))
    End Sub

    ''' <summary>
    ''' The database is rebuilt between two saves. Finding the second save stored, as the only row,
    ''' checks that the first save left no connection open.
    ''' </summary>
    <Fact>
    Public Sub ASaveClosesItsConnection()
        Run("FnSetToDB", "NC")
        FreshDB()
        Assert.Equal("-1", Run("FnSetToDB", "NC")(0))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM INV_tTransaction"))
    End Sub
End Class
