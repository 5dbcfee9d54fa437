Imports Xunit

''' <summary>
''' The transfer of an asset account to another branch, OM_Asset, through the start.
''' </summary>
Public Class AssetTests
    ''' <summary>
    ''' Screen name passed to every [Call] in this class.
    ''' </summary>
    Private Const Scr As String = "OM_Asset"

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so every fact starts from an empty database plus
    ''' one approved purchase.
    ''' </summary>
    Public Sub New()
        FreshDB()
        ' This purchase's account is the one the facts transfer: after a transfer it shows as
        ' branch 01, account 2.
        PurchaseTests.ApprovedPurchase("TBLCONTROL/AccountID=2")
    End Sub

    ''' <summary>
    ''' Every save appends NewAccountID=1 after the caller's settings, and passes "false" to
    ''' FnSetToDB.
    ''' </summary>
    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("asset_new.xml", arrSet.Concat({"TBLCONTROL/NewAccountID=1"}).ToArray()), "false")
    End Function

    <Fact>
    Public Sub AccountIsTransferredOnApproval()
        ' The N fetch blanks AssetDesc and gets back new account number 1 and the description
        ' "Desktop computer" for the account being moved.
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("asset_new.xml", "evOprtnTag=N", "TBLCONTROL/AssetDesc="))(1)
        Assert.Equal("1|Desktop computer", Field(strReply, "TBLCONTROL/NewAccountID") & "|" & Field(strReply, "TBLCONTROL/AssetDesc"))
        ' The maker's save waits (P006). The checker approves it (P003). A second approval of the
        ' same record gives P014, so the transfer is applied only once.
        Assert.Equal("P006", MessageIDs(Save()(1)))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.Equal("P014", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        ' In SQLite, ' ' || NULL is NULL, so IFNULL adds the source branch and account only to
        ' rows that have one. Expected result: old row 01/2 is marked T, and new row 02/1 is
        ' active with source 01 2.
        Assert.Equal("01 2 T|02 1 A 01 2", Query("SELECT group_concat(BrID || ' ' || AccountID || ' ' || AcctStat || IFNULL(' ' || TrfFromBrID || ' ' || TrfFromAcctID, ''), '|') FROM FAM_tMasterCreation"))
        ' The new account keeps the description sent with the save, not the one the N fetch
        ' showed.
        strReply = [Call](Scr, "FnFetchFrmDB", Request("asset_new.xml", "evOprtnTag=M", "TBLCONTROL/NewAccountID=1", "TBLCONTROL/AssetDesc="))(1)
        Assert.Equal("Laptop computer", Field(strReply, "TBLCONTROL/AssetDesc"))
    End Sub

    <Fact>
    Public Sub TransferWaitsOnceAndIsDroppedByRejectOrDelete()
        Save()
        ' A second save while the first transfer still waits fails (0), so only one transfer of an
        ' account can wait.
        Assert.Equal("0", Save()(0))
        ' The U fetch reads the waiting transfer by its queue key, taken from the single
        ' TT_tUnAuth row.
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("asset_new.xml", "evOprtnTag=U", "TBLCONTROL/NewAccountID=1", "TBLCONTROLDEF/HDU_PK_ID=" & Query("SELECT HDU_PK_ID FROM TT_tUnAuth")))(1)
        Assert.Equal("U", Field(strReply, "EVRECSTATUS"))
        ' An M fetch without NewAccountID fails while the transfer only waits.
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("asset_new.xml", "evOprtnTag=M"))
        Assert.Equal("0", arrRes(0))


        ' The checker rejects (P004). The transfer is then saved again and the maker deletes it
        ' (P002).
        Assert.Equal("P004", MessageIDs(Save("evOprtnTag=R", "evUsrId=CHECKER")(1)))
        Save()
        Assert.Equal("P002", MessageIDs(PurchaseTests.Delete(Scr, "asset_new.xml", "TBLCONTROL/NewAccountID=1")(1)))
        ' Both reject and delete undo the transfer: only the source row is left, back at status A,
        ' and the queue is empty.
        Assert.Equal("A|1|0", Query("SELECT group_concat(AcctStat) || '|' || COUNT(*) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM FAM_tMasterCreation"))
    End Sub

    <Fact>
    Public Sub NewNumberTakenInAnotherBranchIsTransferredToo()
        ' A second purchase adds account 1 in branch 01.
        PurchaseTests.ApprovedPurchase()
        ' Account 1 moves to branch 02 as new account 1 and is approved, so number 1 is now taken
        ' in branch 02.
        Save("TBLCONTROL/AccountID=1")
        Save("TBLCONTROL/AccountID=1", "evOprtnTag=A", "evUsrId=CHECKER")
        ' Account 2 goes to branch 03, also as new account 1. The number is taken only in branch
        ' 02, so this transfer is approved (P003).
        Save("TBLCONTROL/TransferBrID=03")
        Assert.Equal("P003", MessageIDs(Save("TBLCONTROL/TransferBrID=03", "evOprtnTag=A", "evUsrId=CHECKER")(1)))
        ' An MC change to the waiting transfer adds a remark, which is stored when it is approved.
        Save("TBLCONTROL/TransferBrID=03", "evOprtnTag=MC", "TBLCONTROL/SplRmk2=Moved")
        Save("TBLCONTROL/TransferBrID=03", "evOprtnTag=A", "evUsrId=CHECKER")
        ' The subquery's ORDER BY fixes the order of the concatenation. The trailing spaces show
        ' that SplRmk2 is empty rather than NULL on those rows.
        Assert.Equal("01 1 T |01 2 T |02 1 A |03 1 A Moved", Query("SELECT group_concat(BrID || ' ' || AccountID || ' ' || AcctStat || ' ' || SplRmk2, '|') FROM (SELECT * FROM FAM_tMasterCreation ORDER BY BrID, AccountID)"))
    End Sub

    <Fact>
    Public Sub OnlyAnOpenAccountIsTransferred()
        ' Account 9 has no record, so its transfer is refused.
        Assert.Equal("0", Save("TBLCONTROL/AccountID=9")(0))
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' Account 2 is already marked T, so a second transfer of it is refused and no third row
        ' appears.
        Assert.Equal("0", Save("TBLCONTROL/NewAccountID=2")(0))
        Assert.Equal("2", Query("SELECT COUNT(*) FROM FAM_tMasterCreation"))
    End Sub
End Class
