Imports Xunit

''' <summary>
''' The depreciation of an asset account for a period, OM_Depreciation, through the start.
''' </summary>
Public Class DepreciationTests
    Private Const Scr As String = "OM_Depreciation"

    Public Sub New()
        FreshDB()
        ' Every test starts from the approved purchase that PurchaseTests sets up, which is the
        ' asset being depreciated.
        PurchaseTests.ApprovedPurchase()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        ' The period start 2026-01-01 is appended after the caller's settings on every save made
        ' through this helper.
        Return [Call](Scr, "FnSetToDB", Request("depreciation_new.xml", arrSet.Concat({"TBLCONTROL/FromDt=2026-01-01"}).ToArray()), "false")
    End Function

    <Fact>
    Public Sub PeriodIsComputedAndPostedOnApproval()
        ' With nothing depreciated yet, a new entry proposes 2026-01-01 as the start.
        Assert.Equal("2026-01-01", Field([Call](Scr, "FnFetchFrmDB", Request("depreciation_new.xml", "evOprtnTag=N"))(1), "TBLCONTROL/FromDt"))
        Assert.Equal("P006", MessageIDs(Save()(1)))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        ' The close value is the opening less the amount: 117041.10 + 2958.90 gives an opening
        ' value of 120000.
        Assert.Equal("2958.90|117041.10|Y", Query("SELECT DepreAmt || '|' || CloseValue || '|' || Posted FROM FAM_tDepreciation"))
        Assert.Equal("D DEPRECIATION 2958.90|C ASSET 2958.90", Query("SELECT group_concat(DrCr || ' ' || Purpose || ' ' || Amount, '|') FROM FAS_tJournal"))
        ' Once the quarter ending 2026-03-31 is approved, the next proposed start is the day
        ' after, 2026-04-01.
        Assert.Equal("2026-04-01", Field([Call](Scr, "FnFetchFrmDB", Request("depreciation_new.xml", "evOprtnTag=N"))(1), "TBLCONTROL/FromDt"))
    End Sub

    <Fact>
    Public Sub AmountCountsFromInstallationOnTheValueLeft()
        ' The purchase's ProvForDepre is changed to 400, and the change is approved before any
        ' depreciation is saved.
        [Call]("OM_Purchase", "FnSetToDB", Request("purchase_new.xml", "evOprtnTag=MC", "TBLCONTROL/ProvForDepre=400"), "false")
        [Call]("OM_Purchase", "FnSetToDB", Request("purchase_new.xml", "evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROL/ProvForDepre=400"), "false")
        [Call](Scr, "FnSetToDB", Request("depreciation_new.xml", "TBLCONTROL/FromDt=2025-12-01"), "false")
        [Call](Scr, "FnSetToDB", Request("depreciation_new.xml", "TBLCONTROL/FromDt=2025-12-01", "evOprtnTag=A", "evUsrId=CHECKER"), "false")
        [Call](Scr, "FnSetToDB", Request("depreciation_new.xml", "TBLCONTROL/FromDt=2026-04-01", "TBLCONTROL/ToDate=2026-12-31"), "false")
        [Call](Scr, "FnSetToDB", Request("depreciation_new.xml", "TBLCONTROL/FromDt=2026-04-01", "TBLCONTROL/ToDate=2026-12-31", "evOprtnTag=A", "evUsrId=CHECKER"), "false")
        ' The second period counts 275 days, from 2026-04-01 to 2026-12-31 inclusive, and its
        ' amounts 118356.16 + 1643.84 add to 120000, so it depreciates only the value the first
        ' one left.
        Assert.Equal("90 118356.16|275 1643.84", Query("SELECT group_concat(Days || ' ' || DepreAmt, '|') FROM FAM_tDepreciation"))
    End Sub

    <Fact>
    Public Sub PeriodAlreadyDepreciatedIsRefused()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' With the quarter approved, saving it again, saving with FromDt 2026-03-01 and approving
        ' with nothing waiting are each refused with status 0.
        Assert.Equal("0", Save()(0))
        Assert.Equal("0", Save("TBLCONTROL/FromDt=2026-03-01")(0))
        Assert.Equal("0", Save("evOprtnTag=A", "evUsrId=CHECKER")(0))
        Dim arrRes() As String = Save("evOprtnTag=R", "evUsrId=CHECKER")
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ' Nothing refused above leaves a trace: one period, an empty queue and only the two
        ' journal lines of the first approval.
        Assert.Equal("1|0|2", Query("SELECT COUNT(*) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) || '|' || (SELECT COUNT(*) FROM FAS_tJournal) FROM FAM_tDepreciation"))
    End Sub

    <Fact>
    Public Sub SaveThatStoresNothingIsRefused()
        Save()
        ' While the first save waits, a second save ending 2026-02-28 is refused, and the query
        ' below shows only the first period's end, 2026-03-31.
        Dim arrRes() As String = Save("TBLCONTROL/ToDate=2026-02-28")
        Assert.Equal("0|V023", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' A change after approval is refused, and the approved period leaves no queue entry
        ' behind.
        arrRes = Save("evOprtnTag=MC")
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("2026-03-31|0", Query("SELECT group_concat(Todt) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM FAM_tDepreciation"))
    End Sub

    <Fact>
    Public Sub RejectAndDeleteDropTheWaitingPeriod()
        Save()
        ' The view and modify fetches of a waiting period both answer with a code instead of data,
        ' before and after the rejection.
        Assert.Equal("P020", MessageIDs([Call](Scr, "FnFetchFrmDB", Request("depreciation_new.xml", "evOprtnTag=V"))(1)))
        Assert.Equal("P004", MessageIDs(Save("evOprtnTag=R", "evUsrId=CHECKER")(1)))
        Assert.Equal("P020", MessageIDs([Call](Scr, "FnFetchFrmDB", Request("depreciation_new.xml", "evOprtnTag=M"))(1)))
        Save()
        ' Delete goes through PurchaseTests.Delete with this screen and example; afterwards
        ' neither the period nor a queue entry remains.
        Assert.Equal("P002", MessageIDs(PurchaseTests.Delete(Scr, "depreciation_new.xml")(1)))
        Assert.Equal("0|0", Query("SELECT COUNT(*) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM FAM_tDepreciation"))
    End Sub
End Class
