Imports Xunit

''' <summary>
''' The service log screen, OM_AMCService, through the start.
''' </summary>
Public Class AMCServiceTests
    ''' <summary>
    ''' Screen class name passed to every [Call] in this class.
    ''' </summary>
    Private Const Scr As String = "OM_AMCService"

    Public Sub New()
        FreshDB()
        PurchaseTwoAssets()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("amcservice_new.xml", arrSet), "false")
    End Function

    ''' <summary>
    ''' Unlike the other screens' helpers, this returns only element 1, the reply XML, so its status
    ''' is never checked.
    ''' </summary>
    Private Function Fetch(ParamArray arrSet() As String) As String
        Return [Call](Scr, "FnFetchFrmDB", Request("amcservice_new.xml", arrSet))(1)
    End Function

    <Fact>
    Public Sub ServiceEntryIsStoredOnApproval()
        Assert.Equal("0|Account Not Available", Refusal(Scr, "amcservice_new.xml", "evOprtnTag=M"))
        ApprovedContract()

        ' N shows warrantyDt as the contract's AMCEndDt, 2028-01-31, and Value as the purchase's
        ' TotalPrice, 120000.
        Dim strNew As String = Fetch("evOprtnTag=N", "TBLCONTROL/warrantyDt=", "TBLCONTROL/Value=")
        Assert.Equal("2028-01-31|120000", Field(strNew, "TBLCONTROL/warrantyDt") & "|" & Field(strNew, "TBLCONTROL/Value"))
        Assert.Equal("P006", MessageIDs(Save()(1)))
        ' A second save while the entry waits answers 0, and the queued XML never takes the 9999.
        Assert.Equal("0", Save("TBLCONTROL/CostIncurred=9999")(0))
        Assert.DoesNotContain("9999", Query("SELECT XMLData FROM TT_tUnAuth"))
        Assert.Equal("P008", MessageIDs(Save("evOprtnTag=A")(1)))
        Assert.Equal("0|Account Already Exists", Refusal(Scr, "amcservice_new.xml", "evOprtnTag=N"))
        Assert.Equal("0|UnApproved Records Cannot Be Viewed", Refusal(Scr, "amcservice_new.xml", "evOprtnTag=V"))
        ' A change to the waiting entry answers P001. After the CHECKER's approval, V shows 1500,
        ' and the stored PartsReplaced comes from the example request.
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "TBLCONTROL/CostIncurred=1500")(1)))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.Equal("1500|Power supply", Field(Fetch("evOprtnTag=V", "TBLCONTROL/CostIncurred="), "TBLCONTROL/CostIncurred") & "|" & Query("SELECT PartsReplaced FROM FAM_tAMCService WHERE Approve = 'Y'"))
        ' The approved entry can neither be opened for change nor changed (E001).
        Assert.Equal("0|Approved Records Cannot be Modified", Refusal(Scr, "amcservice_new.xml", "evOprtnTag=M"))
        Dim arrRes() As String = Save("evOprtnTag=MC", "TBLCONTROL/CostIncurred=1800")
        Assert.Equal("0 E001", arrRes(0) & " " & MessageIDs(arrRes(1)))

        ' A different VisitDt is accepted as a second entry beside the approved one. The count of
        ' 2 below shows that delete for account 2, which has none, removed nothing.
        Assert.Equal("P006", MessageIDs(Save("TBLCONTROL/VisitDt=2027-05-10")(1)))
        arrRes = [Call](Scr, "FnDeleteFrmDB", Request("amcservice_new.xml", "evOprtnTag=D", "TBLCONTROL/AcctID=2"))
        Assert.Equal("0 E001", arrRes(0) & " " & MessageIDs(arrRes(1)))
        Assert.Equal("2", Query("SELECT COUNT(*) FROM FAM_tAMCService"))
    End Sub

    <Fact>
    Public Sub PurchaseWhoseChangeWaitsIsApproved()
        PurchaseChangeWaits()
        ' With account 1's purchase change waiting, N still reports Value 120000.
        Assert.Equal("120000", Field(Fetch("evOprtnTag=N", "TBLCONTROL/Value="), "TBLCONTROL/Value"))
    End Sub
End Class
