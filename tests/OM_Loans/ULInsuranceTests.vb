Imports Xunit

''' <summary>
''' The insurance of a loan file, OM_UL_InsuranceDet_Add, through the start.
''' </summary>
Public Class ULInsuranceTests
    ''' <summary>
    ''' Screen called by every test in this class; requests come from ulinsurance_new.xml.
    ''' </summary>
    Private Const Scr As String = "OM_UL_InsuranceDet_Add"

    Public Sub New()
        FreshDB()
    End Sub

    ''' <summary>
    ''' Same pattern as the other screens: element 1 is the reply XML. Element 0 is compared with 0
    ''' and -1 below.
    ''' </summary>
    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("ulinsurance_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub NewInsuranceShownWhileWaitingAndStoredOnApproval()
        Assert.Equal("P006", MessageIDs(Save("SAM_tDSAgentMst/Lpremamt=4300", "SAM_tDSAgentMst/LOthDet=Cover < 5 lakh")(1)))
        ' A fetch with evOprtnTag=U and HDU_PK_ID=1 returns the record that is still waiting. It
        ' shows premium 4300 and EVRECSTATUS U before any approval.
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("ulinsurance_new.xml", "evOprtnTag=U", "TBLCONTROLDEF/HDU_PK_ID=1", "SAM_tDSAgentMst/Lpremamt="))
        Assert.Equal("4300|U", Field(arrRes(1), "Lpremamt") & "|" & Field(arrRes(1), "ENTITY/EVRECSTATUS"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER", "SAM_tDSAgentMst/Lpremamt=4300")(1)))
        ' The row is found by branch 01 and file number 1, the number the first save took.
        Assert.Equal("4300|Y|Cover < 5 lakh", Query("SELECT Lpremamt || '|' || Approve || '|' || LOthDet FROM Lon_tULInsuranceDet WHERE BrID = '01' AND FileNumber = '1'"))
    End Sub

    <Fact>
    Public Sub FileNumberBelowTheNextFreeIsReplaced()
        Save()
        ' File 1 already exists, so a request for file 0 gets P010 before P006. The number is
        ' replaced by 2, and the branch 01 FileNumber sequence then holds 2.
        Dim arrRes() As String = Save("SAM_tDSAgentMst/FileNumber=0")
        Assert.Equal("P010 P006", MessageIDs(arrRes(1)))
        Assert.Equal("2", Field(arrRes(1), "FileNumber"))
        Assert.Equal("2", Query("SELECT CurVal FROM TT_tSequence WHERE Purpose = 'FileNumber' AND BrID = '01'"))
    End Sub

    <Fact>
    Public Sub ExistingFileIsNotStoredAgainAndChangeNeedsAKnownBranch()
        Save()
        ' A second save of the same file returns only message 91, and the table keeps one row.
        Assert.Equal("91", MessageIDs(Save("evDateTime=20261215100000")(1)))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM Lon_tULInsuranceDet"))
        ' A change (MC) naming branch 99 is refused with 0 and V012.
        Dim arrRes() As String = Save("evOprtnTag=MC", "SAM_tDSAgentMst/BrID=99")
        Assert.Equal("0|V012", arrRes(0) & "|" & MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub ChangeIsStoredOnlyOnApproval()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Dim arrRes() As String = Save("evOprtnTag=MC", "SAM_tDSAgentMst/Lpremamt=4500")
        ' The change returns -1 and P001. The stored premium stays 4200, the example file's value,
        ' until approval.
        Assert.Equal("-1|P001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("4200", Query("SELECT Lpremamt FROM Lon_tULInsuranceDet"))
        Save("evOprtnTag=A", "evUsrId=CHECKER", "SAM_tDSAgentMst/Lpremamt=4500")
        Assert.Equal("4500", Query("SELECT Lpremamt FROM Lon_tULInsuranceDet"))
        Save("evOprtnTag=MC", "SAM_tDSAgentMst/Lpremamt=4700")
        ' Approval without restating 4700 still applies the waiting change.
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("4700", Query("SELECT Lpremamt FROM Lon_tULInsuranceDet"))
    End Sub

    <Fact>
    Public Sub RenumberedFileWaitsUnderTheNumberGivenAndARefusedSaveLeavesNothingWaiting()
        ' The expected string holds the message ids of two replies joined by " | ".
        Assert.Equal("P010 P006 | P003", RenumberedAndApproved(Scr, "ulinsurance_new.xml", "SAM_tDSAgentMst/FileNumber"))
        ' A save that reuses file 2 with another customer name gets 91. It leaves TT_tUnAuth empty
        ' and the approved row unchanged.
        Assert.Equal("91", MessageIDs(Save("evDateTime=20261215110000", "SAM_tDSAgentMst/FileNumber=2", "SAM_tDSAgentMst/CusName=Intruder")(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
        Assert.Equal("2|Meera Iyer|Y", Query("SELECT FileNumber || '|' || CusName || '|' || Approve FROM Lon_tULInsuranceDet"))
    End Sub
End Class
