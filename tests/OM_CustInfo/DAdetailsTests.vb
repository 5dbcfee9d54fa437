Imports Xunit

''' <summary>
''' The dearness-allowance rates by date, OM_DAdetails, through the start.
''' </summary>
Public Class DAdetailsTests
    Private Const Scr As String = "OM_DAdetails"

    Public Sub New()
        ' xUnit builds a new instance for each test, so each test starts on a new database with an
        ' empty TT_tUnAuth queue.
        FreshDB()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        ' Every save here passes "false" for the override flag that Customers.Save takes as
        ' strOverride.
        Return [Call](Scr, "FnSetToDB", Request("dadetails_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub RateWaitsThenIsApprovedAndShown()
        Assert.Equal("P020", MessageIDs(Save()(1)))
        ' The new rate waits: Approve stays N and one queue entry is added, which the approval
        ' below must clear.
        Assert.Equal("42|2026-01-01|N|1", Query("SELECT DAFactor || '|' || DADt || '|' || Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM PAY_tDAMst WHERE DAID = '1'"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y|0", Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM PAY_tDAMst"))
        Assert.Equal("42", Field([Call](Scr, "FnFetchFrmDB", Request("dadetails_new.xml", "evOprtnTag=M", "TBLCONTROL/DAFactor="))(1), "TBLCONTROL/DAFactor"))
        ' After approval, a new-entry fetch proposes DAID 2, one past the stored rate 1.
        Assert.Equal("2", Field([Call](Scr, "FnFetchFrmDB", Request("dadetails_new.xml", "evOprtnTag=N"))(1), "TBLCONTROL/DAID"))
    End Sub

    <Fact>
    Public Sub OnlyAWaitingRateChanges()
        Save()
        ' While rate 1 still waits, a change to 46 goes through; after approval, a change to 50 is
        ' refused and the stored factor stays 46.
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "TBLCONTROL/DAFactor=46")(1)))
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Dim arrRes() As String = Save("evOprtnTag=MC", "TBLCONTROL/DAFactor=50")
        Assert.Equal("0 P020", arrRes(0) & " " & MessageIDs(arrRes(1)))
        ' Saving the example's rate again is also refused once it is stored.
        Assert.Equal("0", Save()(0))
        Assert.Equal("46", Query("SELECT DAFactor FROM PAY_tDAMst"))
        ' DAID 9 does not exist, so the fetch answers with status 1 and its own code rather than
        ' status 0.
        arrRes = [Call](Scr, "FnFetchFrmDB", Request("dadetails_new.xml", "evOprtnTag=V", "TBLCONTROL/DAID=9"))
        Assert.Equal("1 V017", arrRes(0) & " " & MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub RefusedApprovalOrSaveLeavesTheQueueAsItWas()
        Save()
        ' Approval aimed at the missing DAID 9 fails and must leave rate 1 waiting with its queue
        ' entry.
        Dim arrRes() As String = Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROL/DAID=9")
        Assert.Equal("0 E001", arrRes(0) & " " & MessageIDs(arrRes(1)))
        Assert.Equal("N|1", Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM PAY_tDAMst"))
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' A save refused after the real approval adds no queue entry, so the count stays 0.
        Assert.Equal("0", Save()(0))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub
End Class
