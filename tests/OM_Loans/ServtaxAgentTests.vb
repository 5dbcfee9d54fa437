Imports Xunit

''' <summary>
''' The service-tax and GST agent screen, OM_Servtax_mst_Add, through the start. New agents are
''' made on menu Servmst, changes on another menu (Servmod).
''' </summary>
Public Class ServtaxAgentTests
    ''' <summary>
    ''' Screen name given to every Call in this class; the request body is always built from the
    ''' example file servtax_new.xml.
    ''' </summary>
    Private Const Scr As String = "OM_Servtax_mst_Add"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own database file. AgentID
    ''' sequences start over, and COUNT(*) queries see only the rows written by that test.
    ''' </summary>
    Public Sub New()
        FreshDB()
    End Sub

    ''' <summary>
    ''' Saves the example agent with overrides. A bare name such as "evOprtnTag=A" sets
    ''' ENTITY/evOprtnTag, and a path with a slash sets that element. Element 0 of the result is
    ''' compared with codes such as 0 in these tests. Element 1 is the reply XML that MessageIDs and
    ''' Field read.
    ''' </summary>
    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("servtax_new.xml", arrSet), "false")
    End Function

    ''' <summary>
    ''' Runs a new-entry fetch (evOprtnTag=N) with AgentID emptied and returns the number the screen
    ''' puts there.
    ''' </summary>
    Private Function NewAgentID() As String
        Return Field([Call](Scr, "FnFetchFrmDB", Request("servtax_new.xml", "evOprtnTag=N", "SAM_tDSAgentMst/AgentID="))(1), "SAM_tDSAgentMst/AgentID")
    End Function

    <Fact>
    Public Sub NewAgentSavedApprovedAndFetched()
        ' The "<" in Addr3 is written as element text, so the request stays well formed. The query
        ' below shows it is stored as a plain "<".
        Assert.Equal("P006", MessageIDs(Save("SAM_tDSAgentMst/Addr3=Gate < 5")(1)))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        ' LIMIT is quoted because it is an SQL keyword. The 15000 and 50 come from the example
        ' file, since only Addr3 was overridden.
        Assert.Equal("Y|15000|50|Gate < 5", Query("SELECT Approve || '|' || ""LIMIT"" || '|' || STEligiblePercentagetoGov || '|' || Addr3 FROM SAM_tSerTaxMst WHERE AgentID = '1'"))
        ' AgentName, LIMIT and ELIGOV are sent empty, so the values asserted next can only come
        ' from the stored agent.
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("servtax_new.xml", "evOprtnTag=M", "SAM_tDSAgentMst/AgentName=", "SAM_tDSAgentMst/LIMIT=", "SAM_tDSAgentMst/ELIGOV="))
        Assert.Equal("Kiran Traders|15000|50", Field(arrRes(1), "AgentName") & "|" & Field(arrRes(1), "LIMIT") & "|" & Field(arrRes(1), "ELIGOV"))
        Assert.Equal("1|Y", Field(arrRes(1), "ITEMDET/AgentID") & "|" & Field(arrRes(1), "ITEMDET/Approve"))
    End Sub

    <Fact>
    Public Sub NewAgentTakesTheNumberOfItsBranchSequence()
        ' On a fresh database the first agent gets 1. One save moves the next fetched number to 2.
        Assert.Equal("1", NewAgentID())
        Save()
        Assert.Equal("2", NewAgentID())
    End Sub

    <Fact>
    Public Sub SaveRefusedForUnknownBranchAndExistingAgent()
        ' A save for branch 99 returns 0 and only V012, and writes no row. The count of 1 at the
        ' end covers only the later successful save.
        Dim arrRes() As String = Save("SAM_tDSAgentMst/BrID=99")
        Assert.Equal("0|V012", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Save()
        ' Differs from the first save only in evDateTime. The refusal text is checked instead of a
        ' message id.
        Assert.Contains("Agent Already Exists in the Branch", Save("evDateTime=20261215100000")(1))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM SAM_tSerTaxMst"))
    End Sub

    <Fact>
    Public Sub ChangeOnModifyMenuIsAppliedOnItsApproval()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' A change on the Servmod menu gets P001, but the stored name stays the old one until it
        ' is approved.
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "evMnuId=Servmod", "SAM_tDSAgentMst/AgentName=Kiran LLP")(1)))
        Assert.Equal("Kiran Traders", Query("SELECT AgentName FROM SAM_tSerTaxMst"))
        Save("evOprtnTag=A", "evMnuId=Servmod", "evUsrId=CHECKER", "SAM_tDSAgentMst/AgentName=Kiran LLP")
        Assert.Equal("Kiran LLP|Y", Query("SELECT AgentName || '|' || Approve FROM SAM_tSerTaxMst"))
        ' After approval, nothing is left in TT_tUnAuth.
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
        Save("evOprtnTag=MC", "evMnuId=Servmod", "SAM_tDSAgentMst/AgentName=Kiran Logistics")
        ' This approval does not restate the new name, yet the waiting change is still applied.
        Save("evOprtnTag=A", "evMnuId=Servmod", "evUsrId=CHECKER")
        Assert.Equal("Kiran Logistics", Query("SELECT AgentName FROM SAM_tSerTaxMst"))
    End Sub

    <Fact>
    Public Sub AgentIsOpenedInTheBranchOfTheRequest()
        Dim strReply As String = OpenedInBranch02(Scr, "servtax_new.xml", "SAM_tDSAgentMst", "SAM_tDSAgentMst/AgentName=Mysuru Freight")
        Assert.Equal("02|Mysuru Freight", Field(strReply, "SAM_tDSAgentMst/BrID") & "|" & Field(strReply, "SAM_tDSAgentMst/AgentName"))
    End Sub

    <Fact>
    Public Sub RenumberedAgentWaitsUnderTheNumberGiven()
        Assert.Equal("P010 P006 | P003", RenumberedAndApproved(Scr, "servtax_new.xml", "SAM_tDSAgentMst/AgentID"))
        Assert.Equal("2|Y", Query("SELECT AgentID || '|' || Approve FROM SAM_tSerTaxMst"))
    End Sub
End Class
