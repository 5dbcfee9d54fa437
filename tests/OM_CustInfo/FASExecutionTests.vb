Imports Xunit

''' <summary>
''' The posting of the month's pay, OM_FASExecution, through the start: to the accounts once, and the
''' bills to the pay bill.
''' </summary>
Public Class FASExecutionTests
    ''' <summary>
    ''' Screen class name shared by Post and every direct [Call] in this class.
    ''' </summary>
    Private Const Scr As String = "OM_FASExecution"

    ''' <summary>
    ''' Every test starts with branch 01's pay for 2026/12 already processed by PayProcessTests:
    ''' Payroll runs first, then Run. The posting calls below read that processed month.
    ''' </summary>
    Public Sub New()
        FreshDB()
        PayProcessTests.Payroll()
        PayProcessTests.Run()
    End Sub

    ''' <summary>
    ''' Posts branch 01's pay of 2026/12 to the accounts; the message text.
    ''' </summary>
    Friend Shared Function Post(ParamArray arrSet() As String) As String
        Return Field([Call](Scr, "FnSetToDB", Request("fasexecution_new.xml", arrSet), "false")(1), "ERRMSG//MSGVALUE")
    End Function

    ''' <summary>
    ''' Sums FAS_tJournal by Purpose and DrCr, formats each sum to two decimals and joins them with
    ''' '|' in Purpose order. Any duplicate posting would show up as a larger sum. In the expected
    ''' value the debit 92400.00 equals the credits 80870.00 + 11530.00.
    ''' </summary>
    Private Shared Function Journal() As String
        Return Query("SELECT group_concat(Purpose || ' ' || DrCr || ' ' || Amount, '|') FROM (SELECT Purpose, DrCr, printf('%.2f', SUM(Amount)) AS Amount FROM FAS_tJournal GROUP BY Purpose, DrCr ORDER BY Purpose)")
    End Function

    <Fact>
    Public Sub MonthIsPostedOnce()
        Assert.Equal("FAS Posted Successfully", Post())
        Assert.Equal("NETPAY C 80870.00|PAYEXPENSE D 92400.00|RECOVERY C 11530.00", Journal())
        Dim arrRes() As String = [Call](Scr, "FnSetToDB", Request("fasexecution_new.xml"), "false")
        Assert.Equal("0 FAS Already Posted", arrRes(0) & " " & Field(arrRes(1), "ERRMSG//MSGVALUE"))
        Assert.Equal("NETPAY C 80870.00|PAYEXPENSE D 92400.00|RECOVERY C 11530.00", Journal())
        Assert.Equal("23040.00", Field([Call](Scr, "FnFetchFrmDB", Request("fasexecution_new.xml", "evOprtnTag=V"))(1), "TBLCONTROL/NetPay"))
    End Sub

    <Fact>
    Public Sub BillsArePaidToTheSalaryAccountsOnce()
        ' A supplementary bill is saved first, so the pay bill also gets an R1 SUPPLEMENTARY line
        ' of 1000.00, which matches da 1200 less IncTax 200.
        [Call]("OM_SuplBillupdation", "FnSetToDB", Request("suplbillupdation_new.xml", "evOprtnTag=NC", "TBLCONTROL/da=1200", "TBLCONTROL/IncTax=200"), "false")
        Assert.Equal("-1", CStr([Call](Scr, "FnCheckValidation", "", "01", "12", "2026", "1", "2026-12-31")(0)))
        ' The first FnPayPosting answers V328 and a repeat answers V329. PostType=2 answers V328
        ' again, so each post type is posted separately.
        Assert.Equal("V328", MessageIDs([Call](Scr, "FnPayPosting", Request("fasexecution_new.xml"), "false")(1)))
        Assert.Equal("V329", MessageIDs([Call](Scr, "FnPayPosting", Request("fasexecution_new.xml"), "false")(1)))
        Assert.Equal("V328", MessageIDs([Call](Scr, "FnPayPosting", Request("fasexecution_new.xml", "TBLCONTROL/PostType=2"), "false")(1)))
        ' Each pay bill line carries the SBNO of its employee, ordered by EmpNo and then Purpose.
        Assert.Equal("R1 SALARY 23040.00 SB200|R1 SUPPLEMENTARY 1000.00 SB200|R2 SALARY 57830.00 SB201",
                     Query("SELECT group_concat(EmpNo || ' ' || Purpose || ' ' || Amount || ' ' || SBNO, '|') FROM (SELECT * FROM PAY_tPayBill ORDER BY EmpNo, Purpose)"))
        Query("UPDATE SAM_tEmpMaster SET SBNO = '' WHERE EmpNo = 'R2'")
        Dim arrRes() As String = [Call](Scr, "FnCheckValidation", "", "01", "12", "2026", "1", "2026-12-31")
        Assert.Equal("0 R2", arrRes(0) & " " & Field(arrRes(1), "Table/EmpNo"))
    End Sub

    <Fact>
    Public Sub PaySlipByHandIsRefusedInABranchNotTheEmployees()
        ' A hand-entered pay slip for branch 02, month 11 is refused: the status is 0 and
        ' PAY_tSalary has no month 11 row.
        Dim arrRes() As String = [Call](Scr, "FnSetToDB", Request("fasexecution_new.xml", "evOprtnTag=NC", "TBLCONTROL/BranchID=02", "TBLCONTROL/month=11", "TBLCONTROL/Basic=1000"), "false")
        Assert.Equal("0 0", arrRes(0) & " " & Query("SELECT COUNT(*) FROM PAY_tSalary WHERE Month = 11"))
        Assert.Equal("FAS Already Posted", Post("TBLCONTROL/BranchID=02", "TBLCONTROL/month=11"))
    End Sub

    <Fact>
    Public Sub UnknownConstitutionIsRefused()
        ' UI events take the control name and the event name after the request. Constitution code
        ' XX answers 0 with V002.
        Dim arrUI() As String = [Call](Scr, "FnCallFrmUIEvent", Request("fasexecution_new.xml", "CUS_tCusMst/ConstCode=XX"), "TXTConstCode", "onchange")
        Assert.Equal("0|V002", arrUI(0) & "|" & MessageIDs(arrUI(1)))
    End Sub
End Class
