Imports Xunit

''' <summary>
''' The performance benefits of employees, OM_PerBenefit, through the start.
''' </summary>
Public Class PerBenefitTests
    ''' <summary>
    ''' Only a fresh database: tests that need the employee's approved pay call Payroll themselves,
    ''' and the one that does not relies on its absence.
    ''' </summary>
    Private Const Scr As String = "OM_PerBenefit"

    Public Sub New()
        FreshDB()
    End Sub

    ''' <summary>
    ''' Employee R1 and his approved pay master (basic pay 20000), saved and approved through the employee
    ''' master and pay master screens with their examples (queue entries 1 and 2).
    ''' </summary>
    Friend Shared Sub Payroll()
        SaveApprovedEmployee()
        Approved("OM_PayMst", "paymst_new.xml")
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("perbenefit_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub BenefitIsRecordedWithTheBasicPayAndApproved()
        Payroll()
        ' Clearing OldBasic in the request lets the assertion see the value the new-record fetch
        ' fills in, 20000 from the approved pay master.
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("perbenefit_new.xml", "evOprtnTag=N", "SAM_tPreBenefitMst/OldBasic="))(1)
        Assert.Equal("PFID1 20000", Field(strReply, "SAM_tPreBenefitMst/PerBenefitId") & " " & Field(strReply, "SAM_tPreBenefitMst/OldBasic"))
        Assert.Equal("P020", MessageIDs(Save()(1)))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        ' One approval flips Approve to Y, empties the queue and keeps the training row saved with
        ' the benefit.
        Assert.Equal("Y|0|Credit appraisal", Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) || '|' || (SELECT TrainingName FROM SAM_tPreBenefitTraining) FROM SAM_tPreBenefitMst"))
        Assert.Contains("reconciliation arrears", Field([Call](Scr, "FnFetchFrmDB", Request("perbenefit_new.xml", "evOprtnTag=V"))(1), "TBLCONTROL/NotableContriGrd_GrdXml"))
        Assert.Equal("PFID2", Field([Call](Scr, "FnFetchFrmDB", Request("perbenefit_new.xml", "evOprtnTag=N"))(1), "SAM_tPreBenefitMst/PerBenefitId"))
        ' The same request saved a second time answers 0.
        Assert.Equal("0", Save()(0))
        ' A change of the approved benefit is refused with E001 and queues nothing.
        Dim arrRes() As String = Save("evOprtnTag=MC")
        Assert.Equal("0 E001", arrRes(0) & " " & MessageIDs(arrRes(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    <Fact>
    Public Sub OnlyWaitingBenefitsAreWithdrawnAndWithoutApprovedPayNoBasicIsShown()
        ' Without Payroll no pay master is approved, so OldBasic comes back empty.
        Assert.Equal("", Field([Call](Scr, "FnFetchFrmDB", Request("perbenefit_new.xml", "evOprtnTag=N", "SAM_tPreBenefitMst/OldBasic="))(1), "SAM_tPreBenefitMst/OldBasic"))
        Save()
        ' Withdrawing the waiting benefit removes its master row, its contributions and its queue
        ' entry together.
        Assert.Equal("P002", MessageIDs([Call](Scr, "FnDeleteFrmDB", Request("perbenefit_new.xml", "evOprtnTag=D"))(1)))
        Assert.Equal("0|0|0", Query("SELECT COUNT(*) || '|' || (SELECT COUNT(*) FROM SAM_tPreBenefitContri) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM SAM_tPreBenefitMst"))
        ' With nothing left to withdraw, a second delete answers 0 and E001.
        Dim arrRes() As String = [Call](Scr, "FnDeleteFrmDB", Request("perbenefit_new.xml", "evOprtnTag=D"))
        Assert.Equal("0 E001", arrRes(0) & " " & MessageIDs(arrRes(1)))
        ' A fetch for absent data answers V017 both ways, but the status differs: 1 for the M
        ' fetch, 0 for the U fetch of queue entry 99.
        arrRes = [Call](Scr, "FnFetchFrmDB", Request("perbenefit_new.xml", "evOprtnTag=M"))
        Assert.Equal("1 V017", arrRes(0) & " " & MessageIDs(arrRes(1)))
        arrRes = [Call](Scr, "FnFetchFrmDB", Request("perbenefit_new.xml", "evOprtnTag=U", "TBLCONTROLDEF/HDU_PK_ID=99"))
        Assert.Equal("0 V017", arrRes(0) & " " & MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub ProductEventShowsTheProductsCharges()
        ' The product event answers with both charges of SH01, ADMFEE and SHRFEE.
        Dim arrRes() As String = [Call](Scr, "FnCallFrmUIEvent", Request("perbenefit_new.xml", "CUS_tShrAcctMst/PrdID=SH01"), "TXTPrdID", "onchange")
        Assert.Equal("-1|ADMFEE|SHRFEE", arrRes(0) & "|" & Field(arrRes(1), "CUS_tAcctCharges/ChargeId"))
    End Sub

    <Fact>
    Public Sub RejectWithdrawsTheWaitingBenefitWithItsQueueEntry()
        Save()
        ' A checker's reject of the waiting benefit answers -1 and P004 and, as the query shows,
        ' leaves no master, training or queue row.
        Dim arrRes() As String = Save("evOprtnTag=R", "evUsrId=CHECKER")
        Assert.Equal("-1 P004", arrRes(0) & " " & MessageIDs(arrRes(1)))
        Assert.Equal("0|0|0", Query("SELECT COUNT(*) || '|' || (SELECT COUNT(*) FROM SAM_tPreBenefitTraining) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM SAM_tPreBenefitMst"))
    End Sub

    <Fact>
    Public Sub HistoryShowsTheReplacedCustomerWithItsAddress()
        ' The history request comes from EmpLFCTests; the reply names the replaced customer and
        ' carries the address.
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", EmpLFCTests.HistoryRequest("perbenefit_new.xml"))
        Assert.Equal("-1|Mohan Rao", arrRes(0) & "|" & Field(arrRes(1), "CUS_tCusMst/MemFatHusLName"))
        Assert.Contains("12 Hill Road", Field(arrRes(1), "TBLCONTROL/ADDRESS"))
    End Sub
End Class
