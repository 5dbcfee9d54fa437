Imports Xunit

''' <summary>
''' The month's pay run, OM_PayProcess, through the start: each pay column from the pay master, the DA
''' rate, the branch's allowance limits and the employee's instalments, and the month order.
''' </summary>
Public Class PayProcessTests
    Private Const Scr As String = "OM_PayProcess"

    Public Sub New()
        FreshDB()
        Payroll()
    End Sub

    ''' <summary>
    ''' Employees R1 and R2 with their approved pay masters, DA at 42 per cent from 2026-01-01, and R1's
    ''' income tax (2500 a month of 30000), professional tax (200 a month) and vehicle loan (120000 at
    ''' 9.5 per cent, 5000 a month from 2026-12-01).
    ''' </summary>
    Friend Shared Sub Payroll()
        PayMstTests.Staff()
        Approved("OM_DAdetails", "dadetails_new.xml")
        PayMstTests.ApprovedPay()
        Approved("OM_IncomeTax", "incometax_new.xml")
        Approved("OM_ProfessionalTax", "professionaltax_new.xml")
        Approved("OM_LoanMaster", "loanmaster_new.xml", "TBLCONTROL/StrDt=2026-12-01")
    End Sub

    Friend Shared Function Run(ParamArray arrSet() As String) As String
        Return Field([Call](Scr, "FnSetToDB", Request("payprocess_new.xml", arrSet), "false")(1), "ERRMSG//MSGVALUE")
    End Function

    Private Shared Function Pay(ByVal strEmpNo As String, ByVal strCols As String) As String
        Return Query("SELECT " & String.Join(" || ' ' || ", strCols.Split(" "c)) & " FROM PAY_tSalary WHERE EmpNo = '" & strEmpNo & "' ORDER BY Year DESC, Month DESC LIMIT 1")
    End Function

    <Fact>
    Public Sub MonthIsRunAndShownOnThePaySlip()
        Dim arrRun() As String = [Call](Scr, "FnSetToDB", Request("payprocess_new.xml"), "false")
        Assert.Equal("-1 PayProcess Calculated Successfully ", arrRun(0) & " " & Field(arrRun(1), "ERRMSG//MSGVALUE"))
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("payprocess_new.xml", "evOprtnTag=V"))(1)
        Assert.Equal("33250.00 10210.00 23040.00", String.Join(" ", {"TotEar", "TotDedu", "NetPay"}.Select(Function(c) Field(strReply, "TBLCONTROL/" & c))))
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("payprocess_new.xml", "evOprtnTag=V", "TBLCONTROL/month=11"))
        Assert.Equal("1 V017", arrRes(0) & " " & MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub EachPayColumnComesFromItsSource()
        Run()
        ' R1, a clerk: DA 42 % of 20000, HRA 12 %, CCA 300, hill allowance 6 % up to 700; group insurance,
        ' voluntary PF and recurring deposit from their value dates; tax, professional tax, the loan
        ' instalment and a month's interest 120000 x 9.5 / 1200.
        Assert.Equal("20000.00 500.00 8400.00 2400.00 300.00 700.00 300.00 400.00 0.00 100.00 150.00 33250.00",
                     Pay("R1", "Basic SpPay DA HRA CCA HillAllow SplAllow ConveyAllow CashAllow WashAllow NewsAllow TotEar"))
        Assert.Equal("60.00 1000.00 500.00 2500.00 200.00 5000.00 950.00 0.00 10210.00 23040.00", Pay("R1", "GrpIns VolPF RecDep IncTax ProfTAX VechAdv ScrInt Pf TotDedu NetPay"))
        ' R2, an officer in bank quarters: no HRA, rent recovered, CCA 400, hill allowance 8 % capped at 900.
        Assert.Equal("16800.00 0.00 400.00 900.00 250.00 800.00 59150.00 120.00 1200.00 1320.00 57830.00",
                     Pay("R2", "DA HRA CCA HillAllow CashAllow ConveyAllow TotEar GrpIns Quarters TotDedu NetPay"))
        Assert.Equal("115000.00 1 27500.00 1", Query("SELECT BalAmount || ' ' || CurInstall || ' ' || (SELECT Balance || ' ' || CurrnInst FROM SAM_tEmpIncomeTax) FROM SAM_tEmpLoan"))
        Approved("OM_DAdetails", "dadetails_new.xml", "TBLCONTROL/DAID=2", "TBLCONTROL/DAFactor=46", "TBLCONTROL/DADt=2027-01-01")
        Run("TBLCONTROL/Year=2027", "TBLCONTROL/month=1")
        Assert.Equal("9200.00 910.42", Pay("R1", "DA ScrInt"))
    End Sub

    <Fact>
    Public Sub MonthsRunOnceAndInOrder()
        Assert.Equal("PayProcess Calculated Successfully ", Run("TBLCONTROL/month=11"))
        Assert.Equal("PayProcess Already Calculated For This Month", Run("TBLCONTROL/month=11"))
        Assert.Equal("PayProcess Not Calculated For Previous Month", Run("TBLCONTROL/Year=2027", "TBLCONTROL/month=1"))
        [Call]("OM_LoanMaster", "FnSetToDB", Request("loanmaster_new.xml", "TBLCONTROL/LoanID=2", "TBLCONTROL/LnType=SSL", "TBLCONTROL/StrDt=2026-12-01"), "false")
        Assert.Equal("SSLDemand Not yet Raised For This Month", Run())
        Assert.Equal("2026 11", Query("SELECT group_concat(Year || ' ' || Month) FROM PAY_tPayRun"))
    End Sub

    <Fact>
    Public Sub DraftIsKeptUnderTheEmployee()
        Dim arrRes() As String = [Call](Scr, "FnSetToDB", Request("payprocess_new.xml", "evOprtnTag=NF"), "false")
        Assert.Equal("-1 P005 R1", arrRes(0) & " " & MessageIDs(arrRes(1)) & " " & Query("SELECT KeyVal FROM TT_tDraft"))
    End Sub

    <Fact>
    Public Sub UnknownConstitutionIsRefusedOnItsEvent()
        Dim arrRes() As String = [Call](Scr, "FnCallFrmUIEvent", Request("payprocess_new.xml", "CUS_tCusMst/ConstCode=XX"), "TXTConstCode", "onchange")
        Assert.Equal("0 V002", arrRes(0) & " " & MessageIDs(arrRes(1)))
    End Sub
End Class
