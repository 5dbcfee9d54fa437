Imports Xunit

''' <summary>
''' The contract renewal screen, OM_AMCRENEWAL, through the start.
''' </summary>
Public Class AMCRenewalTests
    ''' <summary>
    ''' Screen class name passed to every [Call] in this class.
    ''' </summary>
    Private Const Scr As String = "OM_AMCRENEWAL"

    Public Sub New()
        FreshDB()
        ' Every test starts with the two approved purchases. Only the tests that need it add the
        ' contract.
        PurchaseTwoAssets()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("amcrenewal_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub ApprovedRenewalGivesTheContractItsNewPeriod()
        ApprovedContract()
        ' Save and approval by the maker (P008) leave the contract's dates untouched, and V is
        ' refused while the renewal waits.
        Dim arrRes() As String = Save()
        Assert.Equal("-1|P006", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("P008", MessageIDs(Save("evOprtnTag=A")(1)))
        Assert.Equal("2027-02-01", Query("SELECT AMCStartDt FROM FAM_tAMCMaster"))
        Assert.Equal("0|UnApproved Records Cannot Be Viewed", Refusal(Scr, "amcrenewal_new.xml", "evOprtnTag=V"))
        ' Only the CHECKER's approval moves the renewal's period 2028-02-01 to 2029-01-31 and
        ' amount 9500 into the contract, with LstModBy CHECKER.
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.Equal("2028-02-01|2029-01-31|9500|CHECKER", Query("SELECT AMCStartDt || '|' || AMCEndDt || '|' || AMCAmount || '|' || LstModBy FROM FAM_tAMCMaster"))
        ' The approved renewal can neither be opened for change nor changed (E001).
        Assert.Equal("0|Approved Records Cannot be Modified", Refusal(Scr, "amcrenewal_new.xml", "evOprtnTag=M"))
        arrRes = Save("evOprtnTag=MC", "TBLCONTROL/AMCAmount=1")
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))

        ' A further renewal starting 2029-02-01 is accepted. FAM_tAMCRenewal then holds the
        ' approved one (Y) and the new waiting one (N) in SeqNo order.
        Assert.Equal("P006", MessageIDs(Save("TBLCONTROL/AMCStartDt=2029-02-01")(1)))
        Assert.Equal("Y N", Query("SELECT group_concat(Approve, ' ') FROM (SELECT Approve FROM FAM_tAMCRenewal ORDER BY SeqNo)"))
    End Sub

    <Fact>
    Public Sub PurchaseWhoseChangeWaitsIsApproved()
        ApprovedContract()
        PurchaseChangeWaits()
        ' A waiting purchase change does not block a renewal.
        Assert.Equal("P006", MessageIDs(Save()(1)))
    End Sub

    <Fact>
    Public Sub RenewalNeedsAnApprovedContractAndStartsAfterTheGuarantee()
        ' With no contract, M is refused, delete answers 0 with E001, and a save answers 0 with no
        ' message ID.
        Assert.Equal("0|Account Not Available", Refusal(Scr, "amcrenewal_new.xml", "evOprtnTag=M"))
        Dim arrRes() As String = [Call](Scr, "FnDeleteFrmDB", Request("amcrenewal_new.xml", "evOprtnTag=D"))
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        arrRes = Save()

        Assert.Equal("0|", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ApprovedContract()
        ' With the contract present, a start of 2026-12-01, before account 1's guarantee ends,
        ' gets P020. Nothing is stored or queued.
        arrRes = Save("TBLCONTROL/AMCStartDt=2026-12-01")
        Assert.Equal("0|P020", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("0|0", Query("SELECT (SELECT COUNT(*) FROM FAM_tAMCRenewal) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth)"))
    End Sub
End Class
