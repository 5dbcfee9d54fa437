Imports Xunit

''' <summary>
''' The direct selling agent screen, OM_DSAgentCreation, through the start.
''' </summary>
Public Class DSAgentTests
    Private Const Scr As String = "OM_DSAgentCreation"

    Public Sub New()
        FreshDB()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("dsagent_new.xml", arrSet), "false")
    End Function

    ''' <summary>
    ''' NextNumber asks the new screen (tag N) for the agent number it offers, with optional changes
    ''' such as another category.
    ''' </summary>
    Private Function NextNumber(ParamArray arrSet() As String) As String
        Return Field([Call](Scr, "FnFetchFrmDB", Request("dsagent_new.xml", {"evOprtnTag=N"}.Concat(arrSet).ToArray()))(1), "SAM_tDSAgentMst/AgentID")
    End Function

    ''' <summary>
    ''' The first number offered is 1. Addr3 "Gate &lt; 5" comes back from the table unchanged, so
    ''' the markup character survives the request. After approval, the M fetch fills the blanked
    ''' name and join date, and its grid lists the branch 01 row as approved.
    ''' </summary>
    <Fact>
    Public Sub NewAgentIsStoredOnApproval()
        Assert.Equal("1", NextNumber())
        Assert.Equal("P006", MessageIDs(Save("SAM_tDSAgentMst/Addr3=Gate < 5")(1)))
        Assert.Equal("N|Gate < 5", Query("SELECT Approve || '|' || Addr3 FROM SAM_tDSAgentMst WHERE BrID = '01' AND AgentID = '1'"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("dsagent_new.xml", "evOprtnTag=M", "SAM_tDSAgentMst/AgentName=", "SAM_tDSAgentMst/JoinDate="))(1)
        Assert.Equal("Ravi Kumar|2026-12-15", Field(strReply, "SAM_tDSAgentMst/AgentName") & "|" & Field(strReply, "SAM_tDSAgentMst/JoinDate"))
        Assert.Contains("ITEMDET BrID=""01""", Field(strReply, "SAM_tDSAgentMst/DSADet_GrdXml"))
        Assert.Contains("Approve=""Y""", Field(strReply, "SAM_tDSAgentMst/DSADet_GrdXml"))
    End Sub

    ''' <summary>
    ''' Numbers run per category. With DSA agent 1 approved, the next DSA number is 2, while DST is
    ''' offered 1. A DST agent saved with its own PAN is stored as agent 1 of branch 01 beside the
    ''' DSA one.
    ''' </summary>
    <Fact>
    Public Sub NumberShownForACategorySavesInItsBranch()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("2", NextNumber())
        Assert.Equal("1", NextNumber("SAM_tDSAgentMst/Category=DST"))
        Assert.Equal("P006", MessageIDs(Save("evDateTime=20261215100000", "SAM_tDSAgentMst/Category=DST", "SAM_tDSAgentMst/PAN=QQQQQ1111Q")(1)))
        Assert.Equal("DSA|DST", Query("SELECT group_concat(Category, '|') FROM (SELECT Category FROM SAM_tDSAgentMst WHERE BrID = '01' AND AgentID = '1' ORDER BY Category)"))
    End Sub

    ''' <summary>
    ''' Branch 99 answers 0 with V012. A second agent with number 2 but otherwise the example's
    ''' details is refused with V002 and a message naming branch 01, double space included. The
    ''' table keeps one agent.
    ''' </summary>
    <Fact>
    Public Sub SaveRefusedForUnknownBranchAndExistingAgent()
        Dim arrRes() As String = Save("SAM_tDSAgentMst/BrID=99")
        Assert.Equal("0|V012", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Save()
        arrRes = Save("evDateTime=20261215100000", "SAM_tDSAgentMst/AgentID=2")
        Assert.Equal("V002", MessageIDs(arrRes(1)))
        Assert.Contains("Already Exists in the Branch  01 ", arrRes(1))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM SAM_tDSAgentMst"))
    End Sub

    ''' <summary>
    ''' The change waits (-1, P001) with the old mobile still stored, and approval applies it. The
    ''' second approval sends no mobile, yet 9877777777 is stored, so approval takes its values from
    ''' the waiting change and not from the approval request.
    ''' </summary>
    <Fact>
    Public Sub ChangeIsStoredOnlyOnApproval()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Dim arrRes() As String = Save("evOprtnTag=MC", "SAM_tDSAgentMst/Mobile=9899999999")
        Assert.Equal("-1|P001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("9811111111", Query("SELECT Mobile FROM SAM_tDSAgentMst"))
        Save("evOprtnTag=A", "evUsrId=CHECKER", "SAM_tDSAgentMst/Mobile=9899999999")
        Assert.Equal("9899999999|Y", Query("SELECT Mobile || '|' || Approve FROM SAM_tDSAgentMst"))
        Save("evOprtnTag=MC", "SAM_tDSAgentMst/Mobile=9877777777")
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("9877777777", Query("SELECT Mobile FROM SAM_tDSAgentMst"))
    End Sub

    ''' <summary>
    ''' The M reply for branch 02 shows the branch 02 agent's name, and its grid holds no branch 01
    ''' row.
    ''' </summary>
    <Fact>
    Public Sub AgentIsOpenedInTheBranchOfTheRequest()
        Dim strReply As String = OpenedInBranch02(Scr, "dsagent_new.xml", "SAM_tDSAgentMst", "SAM_tDSAgentMst/AgentName=Mysuru Freight", "SAM_tDSAgentMst/PAN=ZZZZZ9999Z")
        Assert.Equal("Mysuru Freight", Field(strReply, "SAM_tDSAgentMst/AgentName"))
        Assert.DoesNotContain("BrID=""01""", Field(strReply, "SAM_tDSAgentMst/DSADet_GrdXml"))
    End Sub

    ''' <summary>
    ''' After the rejection, the resave is renumbered (P010 P006). Approving number 2 (P003) leaves
    ''' one agent, number 2, approved.
    ''' </summary>
    <Fact>
    Public Sub RenumberedAgentWaitsUnderTheNumberGiven()
        Assert.Equal("P010 P006 | P003", RenumberedAndApproved(Scr, "dsagent_new.xml", "SAM_tDSAgentMst/AgentID"))
        Assert.Equal("2|Y", Query("SELECT AgentID || '|' || Approve FROM SAM_tDSAgentMst"))
    End Sub
End Class
