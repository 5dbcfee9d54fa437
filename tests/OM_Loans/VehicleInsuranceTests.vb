Imports Xunit

''' <summary>
''' The vehicle insurance screen, OM_FAMVechinsur, through the start.
''' </summary>
Public Class VehicleInsuranceTests
    ''' <summary>
    ''' Screen used throughout; requests come from vehinsur_new.xml.
    ''' </summary>
    Private Const Scr As String = "OM_FAMVechinsur"

    Public Sub New()
        FreshDB()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("vehinsur_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub NewRecordIsStoredOnApproval()
        Assert.Equal("P006", MessageIDs(Save("SAM_tDSAgentMst/AssetName=Jeep < 5 yrs")(1)))
        ' The table column is Assetname, but SQLite matches column names without regard to case,
        ' so this reads the AssetName just saved.
        Assert.Equal("Jeep < 5 yrs", Query("SELECT Assetname FROM FAM_tVechInsur"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        ' A new-entry fetch after approval returns JEEP and the example file's Insurto for the
        ' fields sent empty.
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("vehinsur_new.xml", "evOprtnTag=N", "SAM_tDSAgentMst/Typeofvec=", "SAM_tDSAgentMst/Insurto="))(1)
        Assert.Equal("JEEP|2027-12-14", Field(strReply, "SAM_tDSAgentMst/Typeofvec") & "|" & Field(strReply, "SAM_tDSAgentMst/Insurto"))
        ' An insurance date change gets P001. The next approval writes it, and a later approval
        ' without the date still applies the waiting change.
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "SAM_tDSAgentMst/Insurto=2028-12-14")(1)))
        Save("evOprtnTag=A", "evUsrId=CHECKER", "SAM_tDSAgentMst/Insurto=2028-12-14")
        Assert.Equal("2028-12-14|Y", Query("SELECT Insurto || '|' || Approve FROM FAM_tVechInsur"))
        Save("evOprtnTag=MC", "SAM_tDSAgentMst/Insurto=2029-12-14")
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("2029-12-14", Query("SELECT Insurto FROM FAM_tVechInsur"))
    End Sub

    <Fact>
    Public Sub SaveRefusedWithoutVehicleNumbers()
        ' Emptying Engineno alone returns -2 with V002 and V012, and no row is stored.
        Dim arrRes() As String = Save("SAM_tDSAgentMst/Engineno=")
        Assert.Equal("-2|V002 V012", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM FAM_tVechInsur"))
    End Sub

    <Fact>
    Public Sub SaveRefusedForUnknownBranchAndInsuredVehicle()
        Assert.Equal("V012", MessageIDs(Save("SAM_tDSAgentMst/BrID=99")(1)))
        Save()
        ' A second save with only AssetID and evDateTime changed is refused with V002, keeping one
        ' row.
        Assert.Equal("V002", MessageIDs(Save("evDateTime=20261215100000", "SAM_tDSAgentMst/AssetID=VEH-002")(1)))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM FAM_tVechInsur"))
    End Sub

    <Fact>
    Public Sub FetchShowsTheAgentAndItsVehicles()
        ' An agent is first created through OM_DSAgentCreation, so the fetch has an agent name to
        ' return with the vehicle grid.
        [Call]("OM_DSAgentCreation", "FnSetToDB", Request("dsagent_new.xml"), "false")
        Save()
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("vehinsur_new.xml", "evOprtnTag=M"))(1)
        Assert.Equal("Ravi Kumar", Field(strReply, "SAM_tDSAgentMst/AgentName"))
        ' The grid XML lists the saved vehicle by its AssetID attribute.
        Assert.Contains("AssetID=""VEH-001""", Field(strReply, "SAM_tDSAgentMst/DSADet_GrdXml"))
    End Sub

    <Fact>
    Public Sub AgentAndVehiclesAreThoseOfTheBranchOfTheRequest()
        ' Branch 02 is inserted straight into SAM_tBrMst so the saves for branch 02 are not
        ' refused like branch 99.
        Query("INSERT INTO SAM_tBrMst (BrID, BrName) VALUES ('02', 'Mysuru')")
        [Call]("OM_DSAgentCreation", "FnSetToDB", Request("dsagent_new.xml"), "false")
        [Call]("OM_DSAgentCreation", "FnSetToDB", Request("dsagent_new.xml", "SAM_tDSAgentMst/BrID=02", "SAM_tDSAgentMst/AgentName=Mysuru Freight", "SAM_tDSAgentMst/PAN=ZZZZZ9999Z"), "false")
        Save()
        ' Both evBrId and the record's BrID are 02. The Chasisno differs from the branch 01
        ' vehicle.
        Save("evBrId=02", "SAM_tDSAgentMst/BrID=02", "SAM_tDSAgentMst/Chasisno=MA1XY0000Z0002")
        ' The fetch names branch 02 in both places, and the asserts check that the agent and grid
        ' rows come from branch 02 only.
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("vehinsur_new.xml", "evOprtnTag=M", "evBrId=02", "SAM_tDSAgentMst/BrID=02"))(1)
        Assert.Equal("Mysuru Freight", Field(strReply, "SAM_tDSAgentMst/AgentName"))
        Assert.DoesNotContain("BrID=""01""", Field(strReply, "SAM_tDSAgentMst/DSADet_GrdXml"))
    End Sub
End Class
