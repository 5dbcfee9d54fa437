Imports Xunit

''' <summary>
''' The asset purchase screen, OM_Purchase, through the start.
''' </summary>
Public Class PurchaseTests
    Private Const Scr As String = "OM_Purchase"

    Public Sub New()
        FreshDB()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("purchase_new.xml", arrSet), "false")
    End Function

    ''' <summary>
    ''' A new purchase (account 1 of product FA in branch 01, approved by CHECKER).
    ''' </summary>
    Friend Shared Sub ApprovedPurchase(ParamArray arrSet() As String)
        ' The save and its approval get the same caller settings; the approval tags are appended
        ' last.
        [Call](Scr, "FnSetToDB", Request("purchase_new.xml", arrSet), "false")
        ' Approval is made as CHECKER: the first test below shows an approval under the request's
        ' own user answering P008, not P003.
        [Call](Scr, "FnSetToDB", Request("purchase_new.xml", arrSet.Concat({"evOprtnTag=A", "evUsrId=CHECKER"}).ToArray()), "false")
    End Sub

    ''' <summary>
    ''' FnDeleteFrmDB of strScreen. The asset screens' delete leaves its connection open under the
    ''' request's user, menu and time, so it gets a time of its own: later calls do not meet it.
    ''' </summary>
    Friend Shared Function Delete(ByVal strScreen As String, ByVal strFile As String, ParamArray arrSet() As String) As String()
        ' Guid.NewGuid formatted with "N" gives 32 hex digits, a value no other call repeats, used
        ' as evDateTime.
        Return [Call](strScreen, "FnDeleteFrmDB", Request(strFile, arrSet.Concat({"evDateTime=" & Guid.NewGuid().ToString("N")}).ToArray()))
    End Function

    <Fact>
    Public Sub NewPurchaseIsApprovedAndFetchedBack()
        ' The first new record of a fresh database proposes account 1.
        Assert.Equal("1", Field([Call](Scr, "FnFetchFrmDB", Request("purchase_new.xml", "evOprtnTag=N"))(1), "TBLCONTROL/AccountID"))
        Assert.Equal("P006", MessageIDs(Save()(1)))
        Assert.Equal("P008", MessageIDs(Save("evOprtnTag=A")(1)))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y|A|0", Query("SELECT Approve || '|' || AcctStat || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM FAM_tMasterCreation"))
        ' Blanking AssetDesc and InsuranceCompanyValue shows that the M fetch fills both from the
        ' approved purchase, the latter as a name.
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("purchase_new.xml", "evOprtnTag=M", "TBLCONTROL/AssetDesc=", "TBLCONTROL/InsuranceCompanyValue="))(1)
        Assert.Equal("Desktop computer|National Insurance", Field(strReply, "TBLCONTROL/AssetDesc") & "|" & Field(strReply, "TBLCONTROL/InsuranceCompanyValue"))
        ' Once account 1 exists the next proposal is 2.
        Assert.Equal("2", Field([Call](Scr, "FnFetchFrmDB", Request("purchase_new.xml", "evOprtnTag=N"))(1), "TBLCONTROL/AccountID"))
    End Sub

    <Fact>
    Public Sub ChangeIsWrittenOnlyOnApproval()
        ApprovedPurchase()
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "TBLCONTROL/SplRmk2=Moved")(1)))
        ' The queued change leaves the stored row marked M with SplRmk2 still empty.
        Assert.Equal("M|", Query("SELECT Approve || '|' || SplRmk2 FROM FAM_tMasterCreation"))
        ' The approval carries SplRmk2=Moved as well, and the row then reads Moved.
        Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROL/SplRmk2=Moved")
        Save("evOprtnTag=MC", "TBLCONTROL/SplRmk2=Again")
        ' Rejecting the second change drops it: the row keeps Moved, stays approved and the queue
        ' is empty.
        Assert.Equal("P004", MessageIDs(Save("evOprtnTag=R", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y|Moved|0", Query("SELECT Approve || '|' || SplRmk2 || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM FAM_tMasterCreation"))
        ' A change after a reject still goes through on approval.
        Save("evOprtnTag=MC", "TBLCONTROL/SplRmk2=Later")
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("Y|Later", Query("SELECT Approve || '|' || SplRmk2 FROM FAM_tMasterCreation"))
    End Sub

    <Fact>
    Public Sub DeleteWithdrawsOnlyAWaitingPurchase()
        ApprovedPurchase()
        ' Deleting the approved purchase answers P020 and, as the count below shows, removes
        ' nothing.
        Assert.Equal("P020", MessageIDs(Delete(Scr, "purchase_new.xml")(1)))
        Save("TBLCONTROL/AccountID=2")
        ' Purchase 2 is only waiting, so its delete answers P002 and leaves the approved one alone
        ' with an empty queue.
        Assert.Equal("P002", MessageIDs(Delete(Scr, "purchase_new.xml", "TBLCONTROL/AccountID=2")(1)))
        Assert.Equal("1|0", Query("SELECT COUNT(*) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM FAM_tMasterCreation"))
    End Sub

    <Fact>
    Public Sub DraftIsStored()
        Dim arrRes() As String = Save("evOprtnTag=NF", "TBLCONTROL/AccountID=3")
        Assert.Equal("-1|P005|1", arrRes(0) & "|" & MessageIDs(arrRes(1)) & "|" & Query("SELECT COUNT(*) FROM TT_tDraft"))
    End Sub

    <Fact>
    Public Sub GuaranteeExpiresThePeriodInMonthsAfterInstallation()
        ' A guarantee period of 18 months gives the expiry date shown, counted from the
        ' installation date in the file.
        Dim strReply As String = [Call](Scr, "FnCallFrmUIEvent", Request("purchase_new.xml", "TBLCONTROL/GuranteePeriod=18"), "DateOfInstall", "onchange")(1)
        Assert.Equal("2027-07-01", Field(strReply, "TBLCONTROL/GuranteeExpDate"))
    End Sub
End Class
