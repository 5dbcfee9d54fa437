Imports Xunit

''' <summary>
''' The income-tax deduction screen, OM_IncomeTax, and its copy OM__ProfessionalTax, through the start.
''' </summary>
Public Class IncomeTaxTests
    ''' <summary>
    ''' Screen class name used by Save and Fetch. The copy screen is called by its own name further
    ''' down.
    ''' </summary>
    Private Const Scr As String = "OM_IncomeTax"

    ''' <summary>
    ''' After AddEmployees the next queue entry is 3, the HDU_PK_ID used below.
    ''' </summary>
    Public Sub New()
        FreshDB()
        AddEmployees()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("incometax_new.xml", arrSet), "false")
    End Function

    Private Function Fetch(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnFetchFrmDB", Request("incometax_new.xml", arrSet))
    End Function

    <Fact>
    Public Sub ScheduleSavedApprovedAndFetched()
        ' Schedule numbers are the prefix TaxID followed by a sequence number, starting at TaxID1.
        Assert.Equal("TaxID1", Field(Fetch("evOprtnTag=N", "TBLCONTROL/TaxID=")(1), "TBLCONTROL/TaxID"))
        Dim arrRes() As String = Save()
        Assert.Equal("-1|P020", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("N|2500", Query("SELECT Approve || '|' || MonDed FROM SAM_tEmpIncomeTax WHERE EmpNo = 'R1' AND TaxID = 'TaxID1'"))
        ' A U fetch by queue id 3 shows the waiting schedule's MonDed before approval.
        Assert.Equal("2500", Field(Fetch("evOprtnTag=U", "TBLCONTROLDEF/HDU_PK_ID=3", "TBLCONTROL/MonDed=")(1), "TBLCONTROL/MonDed"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=3")(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
        arrRes = Fetch("evOprtnTag=M", "TBLCONTROL/MonDed=", "TBLCONTROL/Balance=")
        Assert.Equal("-1|2500|30000", arrRes(0) & "|" & Field(arrRes(1), "TBLCONTROL/MonDed") & "|" & Field(arrRes(1), "TBLCONTROL/Balance"))
    End Sub

    <Fact>
    Public Sub NewSchedulesAreNumberedInTurn()
        Save()
        ' One sequence numbers schedules across employees. The N fetch offers TaxID2 while TaxID1
        ' is still waiting, and the save for R2 then stores TaxID2.
        Assert.Equal("TaxID2", Field(Fetch("evOprtnTag=N")(1), "TBLCONTROL/TaxID"))
        Save("evDateTime=20261215100000", "TBLCONTROL/EmpNo=R2", "TBLCONTROL/DEmpNo=Anil Sharma")
        Assert.Equal("R1 TaxID1|R2 TaxID2", Query("SELECT group_concat(EmpNo || ' ' || TaxID, '|') FROM SAM_tEmpIncomeTax"))
    End Sub

    <Fact>
    Public Sub ChangeWaitsUntilApprovalAppliesIt()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=3")
        ' A change adds a second row marked M beside the approved one, so during the wait the
        ' table holds "Y 2500|M 3000".
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "TBLCONTROL/MonDed=3000")(1)))
        Assert.Equal("Y 2500|M 3000", Query("SELECT group_concat(Approve || ' ' || MonDed, '|') FROM SAM_tEmpIncomeTax"))
        ' An M fetch while the change waits answers 1 with V017.
        Dim arrRes() As String = Fetch("evOprtnTag=M")
        Assert.Equal("1|V017", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROL/MonDed=3000")
        Assert.Equal("Y 3000", Query("SELECT group_concat(Approve || ' ' || MonDed, '|') FROM SAM_tEmpIncomeTax"))
        Save("evOprtnTag=MC", "TBLCONTROL/MonDed=3500")
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("Y 3500", Query("SELECT group_concat(Approve || ' ' || MonDed, '|') FROM SAM_tEmpIncomeTax"))
    End Sub

    <Fact>
    Public Sub UnknownEmployeeIsRefused()
        ' An unknown employee answers 0 and stores no schedule.
        Dim arrRes() As String = Save("TBLCONTROL/EmpNo=R999")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM SAM_tEmpIncomeTax"))
    End Sub

    <Fact>
    Public Sub ApprovalOfNothingWaitingAndUnknownEntryAreRefused()
        Save()
        ' Approving TaxID9, which has no waiting entry, answers 0 with E014 and leaves the one
        ' queue entry in place.
        Dim arrRes() As String = Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=3", "TBLCONTROL/TaxID=TaxID9")
        Assert.Equal("0|E014|1", arrRes(0) & "|" & MessageIDs(arrRes(1)) & "|" & Query("SELECT COUNT(*) FROM TT_tUnAuth"))
        ' A U fetch of queue id 9, which does not exist, answers 1 with V017.
        arrRes = Fetch("evOprtnTag=U", "TBLCONTROLDEF/HDU_PK_ID=9")
        Assert.Equal("1|V017", arrRes(0) & "|" & MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub CopyUnderAnotherClassSavesAndApproves()
        ' The copy screen uses its own example request and writes to the same SAM_tEmpIncomeTax
        ' table. After approval its single row is R2/TaxID2 with Y.
        Dim arrRes() As String = [Call]("OM__ProfessionalTax", "FnSetToDB", Request("_professionaltax_new.xml"), "false")
        Assert.Equal("-1", arrRes(0))
        [Call]("OM__ProfessionalTax", "FnSetToDB", Request("_professionaltax_new.xml", "evOprtnTag=A", "evUsrId=CHECKER"), "false")
        Assert.Equal("R2|TaxID2|Y", Query("SELECT EmpNo || '|' || TaxID || '|' || Approve FROM SAM_tEmpIncomeTax"))
        ' Non-blank overrides of "1" are still replaced by the stored values: MonDed 2500, Balance
        ' 30000, CurrnInst 0 and TotInst 12 (30000 / 2500).
        Dim arrFetch() As String = [Call]("OM__ProfessionalTax", "FnFetchFrmDB", Request("_professionaltax_new.xml", "evOprtnTag=V", "TBLCONTROL/MonDed=1", "TBLCONTROL/Balance=1", "TBLCONTROL/CurrnInst=1", "TBLCONTROL/TotInst=1"))
        Assert.Equal("-1|2500|30000|0|12", String.Join("|", arrFetch(0), Field(arrFetch(1), "TBLCONTROL/MonDed"), Field(arrFetch(1), "TBLCONTROL/Balance"), Field(arrFetch(1), "TBLCONTROL/CurrnInst"), Field(arrFetch(1), "TBLCONTROL/TotInst")))
        [Call]("OM__ProfessionalTax", "FnSetToDB", Request("_professionaltax_new.xml", "evOprtnTag=MC", "TBLCONTROL/MonDed=3000"), "false")
        [Call]("OM__ProfessionalTax", "FnSetToDB", Request("_professionaltax_new.xml", "evOprtnTag=A", "evUsrId=CHECKER"), "false")
        Assert.Equal("Y 3000", Query("SELECT group_concat(Approve || ' ' || MonDed, '|') FROM SAM_tEmpIncomeTax"))
        ' On the copy screen, an M fetch for an unknown schedule answers 1 with V017, as on the
        ' original.
        arrFetch = [Call]("OM__ProfessionalTax", "FnFetchFrmDB", Request("_professionaltax_new.xml", "evOprtnTag=M", "TBLCONTROL/TaxID=TaxID9"))
        Assert.Equal("1|V017", arrFetch(0) & "|" & MessageIDs(arrFetch(1)))
    End Sub

    <Fact>
    Public Sub CopyQueuesNothingForAnUnknownEmployee()
        ' An unknown employee on the copy screen answers 0 and puts nothing in TT_tUnAuth.
        Dim arrRes() As String = [Call]("OM__ProfessionalTax", "FnSetToDB", Request("_professionaltax_new.xml", "TBLCONTROL/EmpNo=R999"), "false")
        Assert.Equal("0|0", arrRes(0) & "|" & Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub
End Class
