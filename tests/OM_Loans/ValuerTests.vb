Imports Xunit

''' <summary>
''' The valuer screen, OM_UL_ValuerCreation_Add, through the start.
''' </summary>
Public Class ValuerTests
    ''' <summary>
    ''' Screen used throughout; requests come from valuer_new.xml.
    ''' </summary>
    Private Const Scr As String = "OM_UL_ValuerCreation_Add"

    Public Sub New()
        FreshDB()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("valuer_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub NewValuerIsStoredOnApproval()
        Assert.Equal("P006", MessageIDs(Save("SAM_tDSAgentMst/Addr2=Gate < 5")(1)))
        ' Unlike the agent screen, this row is already readable in Lon_tValuerMst right after the
        ' first save, before approval.
        Assert.Equal("Gate < 5", Query("SELECT Addr2 FROM Lon_tValuerMst"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        ' AgentName and ExpiryDate are sent empty, so the fetched values come from the stored
        ' valuer.
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("valuer_new.xml", "evOprtnTag=M", "SAM_tDSAgentMst/AgentName=", "SAM_tDSAgentMst/ExpiryDate="))(1)
        Assert.Equal("Meena Iyer|2029-12-14", Field(strReply, "SAM_tDSAgentMst/AgentName") & "|" & Field(strReply, "SAM_tDSAgentMst/ExpiryDate"))
        ' The city change gets P001. It shows in the table only after the approval that follows.
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "SAM_tDSAgentMst/City=Madurai")(1)))
        Save("evOprtnTag=A", "evUsrId=CHECKER", "SAM_tDSAgentMst/City=Madurai")
        Assert.Equal("Madurai|Y", Query("SELECT City || '|' || Approve FROM Lon_tValuerMst"))
        Save("evOprtnTag=MC", "SAM_tDSAgentMst/City=Salem")
        ' The second approval omits City=Salem, yet the waiting change is applied.
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("Salem", Query("SELECT City FROM Lon_tValuerMst"))
    End Sub

    <Fact>
    Public Sub NewValuerTakesTheNextNumber()
        Save()
        ' One saved valuer makes the next new-entry fetch offer 2.
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("valuer_new.xml", "evOprtnTag=N"))(1)
        Assert.Equal("2", Field(strReply, "SAM_tDSAgentMst/AgentID"))
    End Sub

    <Fact>
    Public Sub SaveRefusedForUnknownBranchAndExistingValuer()
        ' Branch 99 gives V012 alone. The count check below shows only the later save was written.
        Assert.Equal("V012", MessageIDs(Save("SAM_tDSAgentMst/BrID=99")(1)))
        Save()
        ' Saving again with AgentID 2 and a new evDateTime still gets V002, because the rest of
        ' the example valuer is unchanged.
        Assert.Equal("V002", MessageIDs(Save("evDateTime=20261215100000", "SAM_tDSAgentMst/AgentID=2")(1)))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM Lon_tValuerMst"))
    End Sub

    <Fact>
    Public Sub ValuerIsOpenedInTheBranchOfTheRequest()
        Dim strReply As String = OpenedInBranch02(Scr, "valuer_new.xml", "SAM_tDSAgentMst", "SAM_tDSAgentMst/AgentName=Mysuru Valuers", "SAM_tDSAgentMst/PAN=ZZZZZ9999Z")
        Assert.Equal("Mysuru Valuers", Field(strReply, "SAM_tDSAgentMst/AgentName"))
        ' The grid XML from the fetch must hold no row of branch 01, only rows of the request's
        ' branch.
        Assert.DoesNotContain("BrID=""01""", Field(strReply, "SAM_tDSAgentMst/DSADet_GrdXml"))
    End Sub

    <Fact>
    Public Sub RenumberedValuerWaitsUnderTheNumberGiven()
        Assert.Equal("P010 P006 | P003", RenumberedAndApproved(Scr, "valuer_new.xml", "SAM_tDSAgentMst/AgentID"))
        Assert.Equal("2|Y", Query("SELECT AgentID || '|' || Approve FROM Lon_tValuerMst"))
    End Sub
End Class
