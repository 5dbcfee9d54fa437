Imports Xunit

''' <summary>
''' The assets the AMC screens' tests work on, as the purchase screen stores them once approved.
''' </summary>
Friend Module AMCAssets
    ''' <summary>
    ''' Approved purchases of branch 01, product FA: account 1 with its guarantee to 2027-01-01,
    ''' account 2 to 2027-06-30.
    ''' </summary>
    Public Sub PurchaseTwoAssets()
        ' Account 1's TotalPrice of 120000 (2 × 60000) is what the service screen reports as
        ' Value. Its PriceForQty of 60000 is what the contract screen shows as PricePerQty.
        Query("INSERT INTO FAM_tMasterCreation (BrID, PrdID, AccountID, AssetDesc, Qty, PriceForQty, TotalPrice, GuranteeExpDate, Approve) VALUES" &
              " ('01', 'FA', '1', 'Desktop computer', '2', '60000', '120000', '2027-01-01', 'Y'), ('01', 'FA', '2', 'Laser printer', '1', '30000', '30000', '2027-06-30', 'Y')")
    End Sub

    ''' <summary>
    ''' An approved contract of account 1 from 2027-02-01 to 2028-01-31.
    ''' </summary>
    Public Sub ApprovedContract()
        ' The contract starts one month after account 1's guarantee ends. Its AMCAmount of 9000 is
        ' what an approved renewal replaces.
        Query("INSERT INTO FAM_tAMCMaster (BrID, PrdID, AcctID, AssetDesc, VendorID, AMCStartDt, AMCEndDt, AMCAmount, Approve) VALUES ('01', 'FA', '1', 'Desktop computer', 'V100', '2027-02-01', '2028-01-31', '9000', 'Y')")
    End Sub

    ''' <summary>
    ''' A change of account 1 saved on the purchase screen, waiting for approval (Approve M).
    ''' </summary>
    Public Sub PurchaseChangeWaits()
        ' The change goes through the purchase screen's own MC path, so the tests see whatever
        ' state that screen leaves on a waiting change.
        [Call]("OM_Purchase", "FnSetToDB", Request("purchase_new.xml", "evOprtnTag=MC", "TBLCONTROL/SplRmk2=Moved"), "false")
    End Sub

End Module

''' <summary>
''' The maintenance contract screen, OM_AMCMaster, through the start.
''' </summary>
Public Class AMCMasterTests
    ''' <summary>
    ''' Screen class name passed to every [Call] in this class.
    ''' </summary>
    Private Const Scr As String = "OM_AMCMaster"

    Public Sub New()
        FreshDB()
        ' Every test starts with the two approved purchases in place.
        PurchaseTwoAssets()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("amcmaster_new.xml", arrSet), "false")
    End Function

    Private Function Fetch(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnFetchFrmDB", Request("amcmaster_new.xml", arrSet))
    End Function

    <Fact>
    Public Sub ContractIsStoredOnApproval()
        ' N fills AssetDesc and PricePerQty from account 1's approved purchase.
        Dim strReply As String = Fetch("evOprtnTag=N", "TBLCONTROL/AssetDesc=", "TBLCONTROL/PricePerQty=")(1)
        Assert.Equal("Desktop computer|60000", Field(strReply, "TBLCONTROL/AssetDesc") & "|" & Field(strReply, "TBLCONTROL/PricePerQty"))
        Dim arrRes() As String = Save()
        ' Unlike the CUS screens, the save already writes the contract row, with Approve N.
        ' Approval by the same user answers P008 and leaves it N.
        Assert.Equal("-1|P006", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("P008", MessageIDs(Save("evOprtnTag=A")(1)))
        Assert.Equal("N|9000", Query("SELECT Approve || '|' || AMCAmount FROM FAM_tAMCMaster WHERE AcctID = '1'"))
        ' The CHECKER's approval sets Y and LstApprvdBy CHECKER, and empties TT_tUnAuth.
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y|CHECKER|0", Query("SELECT Approve || '|' || LstApprvdBy || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM FAM_tAMCMaster"))
        Assert.Equal("9000", Field(Fetch("evOprtnTag=V", "TBLCONTROL/AMCAmount=")(1), "TBLCONTROL/AMCAmount"))
    End Sub

    <Fact>
    Public Sub PurchaseWhoseChangeWaitsIsApproved()
        PurchaseChangeWaits()
        ' A waiting purchase change neither stops N from reading the asset nor blocks the save.
        Assert.Equal("Desktop computer", Field(Fetch("evOprtnTag=N", "TBLCONTROL/AssetDesc=")(1), "TBLCONTROL/AssetDesc"))
        Dim arrRes() As String = Save()
        Assert.Equal("-1|P006", arrRes(0) & "|" & MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub ContractStartsAfterTheGuarantee()
        ' A start before or on the guarantee expiry (2027-01-01) is refused with P020, so the
        ' start must fall after that day.
        For Each strStart As String In {"2026-06-01", "2027-01-01"}
            Dim arrRes() As String = Save("TBLCONTROL/AMCStartDt=" & strStart)
            Assert.Equal("0|P020", arrRes(0) & "|" & MessageIDs(arrRes(1)))
            Assert.Contains("GURANTEE EXPIRY DATE", arrRes(1))
        Next
        ' Account 2 is refused at the example's start date because its guarantee runs to
        ' 2027-06-30. Account 3 has no purchase and is refused even in 2030.
        Assert.Equal("0", Save("TBLCONTROL/AcctID=2")(0))
        Assert.Equal("0", Save("TBLCONTROL/AcctID=3", "TBLCONTROL/AMCStartDt=2030-01-01")(0))
        ' None of the refusals stored a contract or queued anything.
        Assert.Equal("0|0", Query("SELECT (SELECT COUNT(*) FROM FAM_tAMCMaster) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth)"))
        Assert.Equal("P006", MessageIDs(Save("TBLCONTROL/AcctID=2", "TBLCONTROL/AMCStartDt=2027-07-01")(1)))
        ' With no GuranteeExpDate, the expiry follows from DateOfInstall and GuranteePeriod. 24
        ' months from 2026-01-01 reaches 2028-01-01, and the two saves below fall on either side
        ' of it.
        Query("INSERT INTO FAM_tMasterCreation (BrID, PrdID, AccountID, DateOfInstall, GuranteePeriod, Approve) VALUES ('01', 'FA', '3', '2026-01-01', '24', 'Y')")
        Assert.Equal("0", Save("TBLCONTROL/AcctID=3", "TBLCONTROL/AMCStartDt=2027-12-31")(0))
        Assert.Equal("-1", Save("TBLCONTROL/AcctID=3", "TBLCONTROL/AMCStartDt=2028-01-02")(0))
    End Sub

    <Fact>
    Public Sub WaitingContractIsChangedRejectedOrDeletedApprovedOneIsKept()
        Save()
        ' While the contract waits, N is refused because the account exists, and V is refused
        ' because the contract is unapproved.
        Assert.Equal("0|Account Already Exists", Refusal(Scr, "amcmaster_new.xml", "evOprtnTag=N"))
        Assert.Equal("0|UnApproved Records Cannot Be Viewed", Refusal(Scr, "amcmaster_new.xml", "evOprtnTag=V"))
        ' A change to a waiting contract writes straight into its row: AMCAmount becomes 9200
        ' before any approval.
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "TBLCONTROL/AMCAmount=9200")(1)))
        Assert.Equal("9200", Query("SELECT AMCAmount FROM FAM_tAMCMaster"))
        ' Rejecting a contract that was never approved removes both its row and its queue entry.
        Assert.Equal("P004", MessageIDs(Save("evOprtnTag=R", "evUsrId=CHECKER")(1)))
        Assert.Equal("0|0", Query("SELECT (SELECT COUNT(*) FROM FAM_tAMCMaster) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth)"))
        Save()
        ' A waiting contract can be deleted (P002). A second delete finds nothing and answers 0
        ' with E001, and M then reports the account as not available.
        Assert.Equal("P002", MessageIDs([Call](Scr, "FnDeleteFrmDB", Request("amcmaster_new.xml", "evOprtnTag=D"))(1)))
        Dim arrNone() As String = [Call](Scr, "FnDeleteFrmDB", Request("amcmaster_new.xml", "evOprtnTag=D"))
        Assert.Equal("0|E001", arrNone(0) & "|" & MessageIDs(arrNone(1)))
        Assert.Equal("0|Account Not Available", Refusal(Scr, "amcmaster_new.xml", "evOprtnTag=M"))
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' Once approved, the contract cannot be opened for change, changed (E001) or deleted. The
        ' row keeps 9000 and Y.
        Assert.Equal("0|Approved Records Cannot be Modified", Refusal(Scr, "amcmaster_new.xml", "evOprtnTag=M"))

        Dim arrMod() As String = Save("evOprtnTag=MC", "TBLCONTROL/AMCAmount=1")
        Assert.Equal("0|E001", arrMod(0) & "|" & MessageIDs(arrMod(1)))
        Dim arrDel() As String = [Call](Scr, "FnDeleteFrmDB", Request("amcmaster_new.xml", "evOprtnTag=D"))
        Assert.Contains("Approved records Cannot Be Deleted", arrDel(1))
        Assert.Equal("9000|Y", Query("SELECT AMCAmount || '|' || Approve FROM FAM_tAMCMaster"))
    End Sub

    <Fact>
    Public Sub DraftBecomesAWaitingContract()
        ' NF saves a draft (P005), which G fetches back by HDU_PK_ID 1 with account 2.
        Assert.Equal("P005", MessageIDs(Save("evOprtnTag=NF", "TBLCONTROL/AcctID=2", "TBLCONTROL/AMCStartDt=2027-07-01")(1)))
        Dim strDraft As String = Fetch("evOprtnTag=G", "TBLCONTROLDEF/HDU_PK_ID=1")(1)
        Assert.Equal("2|1", Field(strDraft, "TBLCONTROL/AcctID") & "|" & Field(strDraft, "TBLCONTROLDEF/HDU_PK_ID"))
        ' GC turns the draft into a waiting contract (P006). The query confirms TT_tDraft is
        ' emptied and the row waits with N.
        Assert.Equal("P006", MessageIDs(Save("evOprtnTag=GC", "TBLCONTROLDEF/HDU_PK_ID=1", "TBLCONTROL/AcctID=2", "TBLCONTROL/AMCStartDt=2027-07-01")(1)))
        Assert.Equal("0|N", Query("SELECT (SELECT COUNT(*) FROM TT_tDraft) || '|' || Approve FROM FAM_tAMCMaster WHERE AcctID = '2'"))
    End Sub
End Class
