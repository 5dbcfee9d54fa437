Imports Xunit

''' <summary>
''' The employee exit screen, OM_EmpExit, through the start.
''' </summary>
Public Class EmpExitTests
    Private Const Scr As String = "OM_EmpExit"

    Public Sub New()
        FreshDB()
        SaveApprovedEmployee()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("empexit_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub ExitIsStoredAndFetched()
        ' Emptying EmpExitID makes the new-entry fetch propose the next ID, EXID1 on a fresh
        ' database.
        Assert.Equal("EXID1", Field([Call](Scr, "FnFetchFrmDB", Request("empexit_new.xml", "evOprtnTag=N", "SAM_tEmpExit/EmpExitID="))(1), "SAM_tEmpExit/EmpExitID"))
        Dim arrRes() As String = Save()
        Assert.Equal("-1|P020", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ' The stored row is keyed by employee R1 and EXID1.
        Assert.Equal("1|Resignation|45000", Query("SELECT BranchId || '|' || TerminMode || '|' || TerminBenefitPay FROM SAM_tEmpExit WHERE EmpNo = 'R1' AND EmpExitID = 'EXID1'"))
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "SAM_tEmpExit/PayDt=2027-01-20")(1)))
        ' The pay date change is read back, and the termination mode is unchanged by it.
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("empexit_new.xml", "evOprtnTag=M", "SAM_tEmpExit/TerminMode=", "SAM_tEmpExit/PayDt="))(1)
        Assert.Equal("Resignation|2027-01-20", Field(strReply, "SAM_tEmpExit/TerminMode") & "|" & Field(strReply, "SAM_tEmpExit/PayDt"))
    End Sub

    <Fact>
    Public Sub SecondExitOrUnknownEmployeeRefused()
        Save()
        ' A second exit for R1 under EXID2 is refused, as is one for the unknown employee R9, so
        ' one row remains.
        Assert.Equal("0", Save("evDateTime=20261215100000", "SAM_tEmpExit/EmpExitID=EXID2")(0))
        Assert.Equal("0", Save("SAM_tEmpExit/EmpNo=R9")(0))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM SAM_tEmpExit"))
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("empexit_new.xml", "evOprtnTag=N"))
        ' Once R1's exit is stored, the new-entry fetch answers with status 1 and a code instead
        ' of a fresh ID.
        Assert.Equal("1|V023", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        arrRes = [Call](Scr, "FnFetchFrmDB", Request("empexit_new.xml", "evOprtnTag=V", "SAM_tEmpExit/EmpNo=R9"))
        Assert.Equal("1|V017", arrRes(0) & "|" & MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub ProductEventShowsTheProductsCharges()
        Dim arrRes() As String = [Call](Scr, "FnCallFrmUIEvent", Request("empexit_new.xml"), "TXTPrdID", "onchange")
        ' The product event answers with status -1 and the charges ADMFEE and SHRFEE joined by
        ' "|".
        Assert.Equal("-1|ADMFEE|SHRFEE", arrRes(0) & "|" & Field(arrRes(1), "CUS_tAcctCharges/ChargeID"))
    End Sub
End Class
