Imports Xunit

''' <summary>
''' The dividend received screen, OM_DividendReceivedEntry, through the start.
''' </summary>
Public Class DividendReceivedEntryTests
    Private Const Scr As String = "OM_DividendReceivedEntry"

    Public Sub New()
        FreshDB()
    End Sub

    Private Function Run(ByVal strMethod As String, ByVal strTag As String, ParamArray arrSet() As String) As String()
        ' Wraps Job with this screen and its example, so each test names only the method, the tag
        ' and any field settings.
        Return Job(Scr, "dividend_new.xml", strMethod, strTag, arrSet)
    End Function

    <Fact>
    Public Sub EntrySavedApprovedAndFetched()
        Assert.Equal("P006", MessageIDs(Run("FnSetToDB", "NC")(1)))
        ' The saved entry for fund MF01 stays unapproved until the approval below.
        Assert.Equal("N", Query("SELECT Approve FROM INV_TDivReceivables WHERE FundCode = 'MF01'"))
        Run("FnSetToDB", "A", "evUsrId=CHECKER")
        Assert.Equal("Y", Query("SELECT Approve FROM INV_TDivReceivables WHERE FundCode = 'MF01'"))
        Dim arrRes() As String = Run("FnFetchFrmDB", "M")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("1200", Field(arrRes(1), "TBLCONTROL/TotalDividend"))
        ' The view reply spells the field RemainigUnits, and it must be read under that name.
        Assert.Equal("1000", Field(Run("FnFetchFrmDB", "V")(1), "TBLCONTROL/RemainigUnits"))
    End Sub

    <Fact>
    Public Sub ViewOfAWaitingEntryIsRefused()
        Run("FnSetToDB", "NC")
        ' Viewing an entry that still waits answers with status 0 and the same code seen for a
        ' missing entry.
        Dim arrRes() As String = Run("FnFetchFrmDB", "V")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("P019", MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub NewEntryStartsFromTheFundsLatestPurchase()
        Query("INSERT INTO INV_TPurchase VALUES ('MF01', 'Growth Fund', '1', '2026-04-01', '1000', '12.50', '12500'), ('MF01', 'Growth Fund', '2', '2026-06-01', '400', '13.00', '5200')")
        Dim arrRes() As String = Run("FnFetchFrmDB", "N")
        ' Two purchases of MF01 exist, but only the later one (2026-06-01, 400 at 13.00, giving
        ' 5200) is taken, not the sums 1400 and 17700.
        Assert.Equal("400", Field(arrRes(1), "TBLCONTROL/TotalQty"))
        Assert.Equal("5200", Field(arrRes(1), "TBLCONTROL/TotalAmount"))
    End Sub

    <Fact>
    Public Sub SecondEntryUnknownFundAndEmptyKeyAreRefused()
        Run("FnSetToDB", "NC")
        Dim arrSecond() As String = Run("FnSetToDB", "NC", "evDateTime=20261215100100")
        ' A repeat save of the same entry a minute later is refused, and only one row remains.
        Assert.Equal("0", arrSecond(0))
        Assert.Equal("V023", MessageIDs(arrSecond(1)))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM INV_TDivReceivables"))
        Dim arrRes() As String = Run("FnFetchFrmDB", "V", "INV_TDivReceivables/FundCode=MF09")
        ' An unknown fund answers with status 1, while an empty fund code and an unknown
        ' constitution code answer with another code.
        Assert.Equal("1", arrRes(0))
        Assert.Equal("P019", MessageIDs(arrRes(1)))
        Assert.Equal("V002", MessageIDs(Run("FnFetchFrmDB", "V", "INV_TDivReceivables/FundCode=")(1)))
        Dim arrUI() As String = [Call](Scr, "FnCallFrmUIEvent", Request("dividend_new.xml", "CUS_tCusMst/ConstCode=XX"), "TXTConstCode", "onchange")
        Assert.Equal("V002", MessageIDs(arrUI(1)))
    End Sub

    <Fact>
    Public Sub ProductsChargesReplaceThoseShownAndMissingEntryIsNotOpened()
        Dim arrUI() As String = [Call](Scr, "FnCallFrmUIEvent", Request("dividend_new.xml", "CUS_tShrAcctMst/PrdID=SH01", "CUS_tAcctCharges/ChargeId=OLDFEE"), "TXTPrdID", "onchange")
        ' The product event replaces the OLDFEE charge already in the request with SH01's ADMFEE
        ' and SHRFEE, joined by "|".
        Assert.Equal("ADMFEE|SHRFEE", Field(arrUI(1), "CUS_tAcctCharges/ChargeId"))
        Dim arrRes() As String = Run("FnFetchFrmDB", "M")
        ' With nothing saved, the modify fetch answers with status 0.
        Assert.Equal("0", arrRes(0))
        Assert.Equal("P019", MessageIDs(arrRes(1)))
    End Sub
End Class
