Imports Xunit

''' <summary>
''' The month's pay run of a branch by leave type, OM_LeaveCalculation, through the start: the pay
''' figures of the run reduced for the days of that leave taken in the month.
''' </summary>
Public Class LeaveCalculationTests
    Private Const Scr As String = "OM_LeaveCalculation"

    Public Sub New()
        FreshDB()
        PayProcessTests.Payroll()
        ' R1 takes 3 days of leave without pay (LOP) from 2027-01-10.
        Approved("OM_EmpLeave", "empleave_new.xml", "SAM_tEmpLeave/LevTyp=LOP",
                             "TBLCONTROL/LevGrd_GrdXml=<NewDataSet><ITEMDET FromDt=""2027-01-10"" ToDt=""2027-01-12"" GrantDays=""0"" TakenDays=""3"" /></NewDataSet>")
    End Sub

    Private Shared Function Run(ParamArray arrSet() As String) As String
        Return Field([Call](Scr, "FnSetToDB", Request("leavecalculation_new.xml", arrSet), "false")(1), "ERRMSG//MSGVALUE")
    End Function

    <Fact>
    Public Sub BranchIsRunWithItsLeaveAndShown()
        Dim arrRun() As String = [Call](Scr, "FnSetToDB", Request("leavecalculation_new.xml"), "false")
        Assert.Equal("-1 Calculated Successfully ", arrRun(0) & " " & Field(arrRun(1), "ERRMSG//MSGVALUE"))
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("leavecalculation_new.xml", "evOprtnTag=V"))(1)
        Assert.Equal("30032.26 10210.00 19822.26", String.Join(" ", {"TotEar", "TotDedu", "NetPay"}.Select(Function(c) Field(strReply, "TBLCONTROL/" & c))))
    End Sub

    <Fact>
    Public Sub EarningsAreReducedForTheLeaveDaysOfTheMonth()
        Run()
        ' 28 of the 31 days of January are paid: 20000 x 28 / 31, DA 8400 x 28 / 31, ...
        Assert.Equal("3 18064.52 7587.10 2167.74 632.26 30032.26", Query("SELECT LeaveDays || ' ' || Basic || ' ' || DA || ' ' || HRA || ' ' || HillAllow || ' ' || TotEar FROM PAY_tSalary WHERE EmpNo = 'R1'"))
        Assert.Equal("0 59150.00", Query("SELECT LeaveDays || ' ' || TotEar FROM PAY_tSalary WHERE EmpNo = 'R2'"))
        Assert.Equal("Already Calculated For This Month", Run("TBLCONTROL/LevType=CL"))
        Assert.Equal("Not Calculated For Previous Month", Run("TBLCONTROL/month=3"))
    End Sub

    <Fact>
    Public Sub UnknownConstitutionIsRefusedOnItsEvent()
        Dim arrRes() As String = [Call](Scr, "FnCallFrmUIEvent", Request("leavecalculation_new.xml", "CUS_tCusMst/ConstCode=XX"), "TXTConstCode", "onchange")
        Assert.Equal("0 V002", arrRes(0) & " " & MessageIDs(arrRes(1)))
    End Sub
End Class
