Imports Xunit

''' <summary>
''' The dividend payment ledger, OM_DivPayLdgr, through the start: the dividend of share account 1
''' (product SH01, 10 shares at 100 in an approved share group) for 2024 and 2025.
''' </summary>
Public Class DivPayLdgrTests
    Private Const Scr As String = "OM_DivPayLdgr"

    Public Sub New()
        FreshDB()
        ' Share account 1 holds 10 shares at 100, approved on 2026-01-02, with dividend rates of 8
        ' for 2024 and 7 for 2025.
        Query("INSERT INTO CUS_tShrAcctMst (BrID, AcctID, CusID, PrdID, Approve) VALUES ('01', '1', '7', 'SH01', 'Y')")
        Query("INSERT INTO CUS_tShrInstLdgrHdr (BrID, BusnDt, InsGrpID, PrdID, AcctID, NoOfShr, ShrAmt, Approve, Reject) VALUES ('01', '2026-01-02', 1, 'SH01', '1', '10', '100', 'Y', 'N')")
        Query("INSERT INTO CUS_tDivRate VALUES ('SH01', 2024, 8), ('SH01', 2025, 7)")
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("divpayldgr_new.xml", arrSet), "false")
    End Function

    Private Function Dividend() As String
        ' The account change event reports the shares held and the DistFrom and DistTo fields,
        ' joined with spaces.
        Dim strReply As String = [Call](Scr, "FnCallFrmUIEvent", Request("divpayldgr_new.xml", "evOprtnTag=N"), "TXTBRSAcctID", "onchange")(1)
        Return Field(strReply, "NoOfShr") & " " & Field(strReply, "DistFrom") & " " & Field(strReply, "DistTo")
    End Function

    <Fact>
    Public Sub DividendIsPaidOnApproval()
        ' The rates 8 and 7 add to 15, and 15 percent of the 1000 held (10 at 100) is 150.
        Assert.Equal("10 15 150", Dividend())
        Dim arrRes() As String = Save()
        Assert.Equal("-1|P006 P023", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ' Approval names instruction group 1, the one the save created.
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER", "INT_tInstLdgrHdr/InsGrpID=1")(1)))
        ' printf('%g') drops trailing zeros so the amount reads 150; account 1 is credited and
        ' DIVPAYABLE debited.
        Assert.Equal("C DIVIDEND 150 1|D TTFR 150 DIVPAYABLE", Query("SELECT group_concat(DrCr || ' ' || Purpose || ' ' || printf('%g', Amount) || ' ' || AcctID, '|') FROM FAS_tJournal"))
        Assert.Equal("2024 2025", Query("SELECT group_concat(DivYr, ' ') FROM CUS_tDivPaid WHERE InsGrpID = 1"))
        ' Both years are now recorded as paid for group 1, so the event shows 0 and 0 for the same
        ' 10 shares.
        Assert.Equal("10 0 0", Dividend())
    End Sub

    <Fact>
    Public Sub SaveWhileAGroupWaitsIsRefused()
        Save()
        Dim arrRes() As String = Save("evDateTime=20261215100100")
        ' A second save a minute later is refused while the first group still waits, and the queue
        ' keeps its single entry.
        Assert.Equal("0|V017", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    <Fact>
    Public Sub WaitingGroupIsViewedRejectedOrDeleted()
        Save()
        ' HDU_PK_ID 1 selects the queue entry, so the waiting group is read with record status U
        ' and its amount of 150.
        Dim strWaiting As String = [Call](Scr, "FnFetchFrmDB", Request("divpayldgr_new.xml", "evOprtnTag=U", "evUsrId=CHECKER", "INT_tInstLdgrHdr/InsGrpID=1", "TBLCONTROLDEF/HDU_PK_ID=1"))(1)
        Assert.Equal("U 150", Field(strWaiting, "EVRECSTATUS") & " " & Field(strWaiting, "DistTo"))
        Assert.Equal("P004", MessageIDs(Save("evOprtnTag=R", "evUsrId=CHECKER", "INT_tInstLdgrHdr/InsGrpID=1")(1)))
        Save()
        ' The delete targets group 2, saved after the rejection; group 1 stays rejected (N, Y) and
        ' the queue ends empty.
        Assert.Equal("P002", MessageIDs([Call](Scr, "FnDeleteFrmDB", Request("divpayldgr_new.xml", "evOprtnTag=D", "INT_tInstLdgrHdr/InsGrpID=2"))(1)))
        Assert.Equal("1 N Y|0", Query("SELECT group_concat(InsGrpID || ' ' || Approve || ' ' || Reject, '|') || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM INT_tInstLdgrHdr"))
    End Sub
End Class
