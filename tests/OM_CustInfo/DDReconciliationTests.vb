Imports Xunit

''' <summary>
''' The reconciliation of issued drafts, OM_DDReconciliation, through the start, on the two approved
''' drafts of issue 1 of branch 01 of 2026-12-15.
''' </summary>
Public Class DDReconciliationTests
    Private Const Scr As String = "OM_DDReconciliation"

    Public Sub New()
        FreshDB()
        ' Two approved drafts of one issue group, for 2500 and 1200, both without a reconciliation
        ' status, make up the unpaid list.
        Query("INSERT INTO SAM_tMultiTransactions (BrID, BusnDt, InsgrpID, SlNo, InstDate, InstNo, AcctID, Favouring, PayableAt, Amount, Approve) VALUES" &
              " ('01', '2026-12-15', '1', 1, '2026-12-15', '1', '1', 'City Water Board', 'Pune', 2500, 'Y'), ('01', '2026-12-15', '1', 2, '2026-12-15', '2', '1', 'State Electricity Board', 'Mumbai', 1200, 'Y')")
    End Sub

    Private Function Unpaid() As String
        ' The filter button's reply carries the grid as XML text in DataGrid1; it is parsed and
        ' every InstNo attribute is joined with spaces, giving "1 2" for both drafts.
        Dim arrRes() As String = [Call](Scr, "FnCallFrmUIEvent", Request("ddreconciliation_new.xml"), "BTNFilter", "onclick")
        Dim xdGrid As New Xml.XmlDocument
        xdGrid.LoadXml(Field(arrRes(1), "TBLCONTROLDEF/DataGrid1"))
        Return String.Join(" ", xdGrid.SelectNodes("//@InstNo").Cast(Of Xml.XmlNode)().Select(Function(n) n.Value))
    End Function

    <Fact>
    Public Sub PaidDraftsAreReconciled()
        Assert.Equal("1 2", Unpaid())
        Assert.Equal("P001", MessageIDs([Call](Scr, "FnSetToDB", Request("ddreconciliation_new.xml", "TBLCONTROL/SpcrBnkNme=Bank < 5"))(1)))
        ' Only draft 1 is reconciled on 2027-01-10; draft 2's status is null, which COALESCE turns
        ' into an empty string, hence the trailing "|".
        Assert.Equal("Y 2027-01-10|", Query("SELECT group_concat(COALESCE(RecnStatus || ' ' || RecnDt, ''), '|') FROM SAM_tMultiTransactions"))
        Assert.Equal("2", Unpaid())
    End Sub

    <Fact>
    Public Sub ADraftIsPaidWithinSixMonthsOfItsDate()
        ' The date is swapped by plain text replacement, so this relies on 2027-01-10 appearing in
        ' the example file.
        Dim strLate As String = Request("ddreconciliation_new.xml").Replace("2027-01-10", "2027-06-16")
        Dim arrRes() As String = [Call](Scr, "FnSetToDB", strLate)
        ' 2027-06-16 is six months and a day after the drafts' 2026-12-15 date and is refused with
        ' nothing reconciled, while 2027-06-15, exactly six months, is accepted.
        Assert.Equal("0|V007", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM SAM_tMultiTransactions WHERE RecnStatus = 'Y'"))
        Assert.Equal("P001", MessageIDs([Call](Scr, "FnSetToDB", strLate.Replace("2027-06-16", "2027-06-15"))(1)))
    End Sub
End Class
