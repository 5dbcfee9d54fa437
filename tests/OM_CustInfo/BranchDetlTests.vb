Imports Xunit

''' <summary>
''' The branch premises screen, OM_BranchDetl, through the start.
''' </summary>
Public Class BranchDetlTests
    ''' <summary>
    ''' Screen name passed to every [Call] in this class.
    ''' </summary>
    Private Const Scr As String = "OM_BranchDetl"

    Public Sub New()
        FreshDB()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("branchdetl_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub PremisesWaitAndAreApprovedBySecondUser()
        Dim arrRes() As String = Save()
        Assert.Equal("-1|P006", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ' The waiting premises have Approve N and a queue row under menu BRD01, keyed by BrID.
        Assert.Equal("N|BRD01", Query("SELECT p.Approve || '|' || u.MnuID FROM SAM_tBranchDetl p JOIN TT_tUnAuth u ON u.KeyVal = p.BrID"))
        ' The maker approving their own save gets P008. The checker's approval (P003) sets Approve
        ' Y, keeps rent 25000 and empties the queue.
        Assert.Equal("P008", MessageIDs(Save("evOprtnTag=A")(1)))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y|25000|0", Query("SELECT Approve || '|' || Rent || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM SAM_tBranchDetl WHERE BrID = '1'"))
        Assert.Equal("-1", CStr([Call](Scr, "FnFetchFrmDB", Request("branchdetl_new.xml", "evOprtnTag=V"))(0)))
    End Sub

    <Fact>
    Public Sub ApprovedPremisesAreKeptAndUnknownOnesNotFound()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' Saving approved premises again with rent 30000 is refused. The delete is refused with a
        ' message, and the rent stays 25000.
        Assert.Equal("0", Save("evDateTime=20261215100000", "SAM_tBranchDetl/TXTRent=30000")(0))
        Assert.Contains("Approved records Cannot Be Deleted", [Call](Scr, "FnDeleteFrmDB", Request("branchdetl_new.xml", "evOprtnTag=D"))(1))
        Assert.Equal("25000", Query("SELECT Rent FROM SAM_tBranchDetl"))
        ' A V fetch of unknown branch 7 returns 1 together with V025.
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("branchdetl_new.xml", "evOprtnTag=V", "SAM_tBranchDetl/BrID=7"))
        Assert.Equal("1|V025", arrRes(0) & "|" & MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub DraftIsStored()
        ' NF keeps the record as a draft: P005 and one TT_tDraft row.
        Dim arrRes() As String = Save("evOprtnTag=NF")
        Assert.Equal("-1|P005|1", arrRes(0) & "|" & MessageIDs(arrRes(1)) & "|" & Query("SELECT COUNT(*) FROM TT_tDraft"))
    End Sub

    <Fact>
    Public Sub WaitingPremisesAreDeletedAndGuaranteeEndComputed()
        Save()
        ' Premises that still wait can be deleted (P002), which removes their row.
        Assert.Equal("P002", MessageIDs([Call](Scr, "FnDeleteFrmDB", Request("branchdetl_new.xml", "evOprtnTag=D"))(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM SAM_tBranchDetl"))
        ' Changing the install date makes the screen compute the guarantee end from the example's
        ' values.
        Assert.Equal("2027-12-01", Field([Call](Scr, "FnCallFrmUIEvent", Request("branchdetl_new.xml"), "DateOfInstall", "onchange")(1), "TBLCONTROL/GuranteeExpDate"))
    End Sub
End Class
