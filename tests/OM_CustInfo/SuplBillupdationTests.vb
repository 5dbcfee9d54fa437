Imports Xunit

''' <summary>
''' The supplementary pay bill, OM_SuplBillupdation, through the start: entered, changed and shown,
''' and not changed once the month is posted.
''' </summary>
Public Class SuplBillupdationTests
    Private Const Scr As String = "OM_SuplBillupdation"

    ''' <summary>
    ''' The bill rests on a payroll that has been run, so both calls come before any test.
    ''' </summary>
    Public Sub New()
        FreshDB()
        PayProcessTests.Payroll()
        PayProcessTests.Run()
    End Sub

    Private Shared Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("suplbillupdation_new.xml", arrSet), "false")
    End Function

    Private Shared Function Fetch(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnFetchFrmDB", Request("suplbillupdation_new.xml", arrSet))
    End Function

    ''' <summary>
    ''' The first entry is stored at once (status -1, P020), and a second NC for the same employee
    ''' answers 0. The shown totals mix both saves: TotEar 1500 is da 1200 plus HillAllow 300, and
    ''' NetPay 1300 is 1500 less the 200 deducted. Employee R2 has no bill, so its view answers 1
    ''' with V017.
    ''' </summary>
    <Fact>
    Public Sub SupplementaryBillIsEnteredChangedAndShown()
        Dim arrRes() As String = Save("evOprtnTag=NC", "TBLCONTROL/da=1200", "TBLCONTROL/IncTax=200")
        Assert.Equal("-1 P020", arrRes(0) & " " & MessageIDs(arrRes(1)))
        Assert.Equal("0", Save("evOprtnTag=NC", "TBLCONTROL/da=1200")(0))
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "TBLCONTROL/HillAllow=300", "TBLCONTROL/HORmrk=Arrears of DA")(1)))
        Dim strReply As String = Fetch()(1)
        Assert.Equal("1200.00 300.00 1500.00 200.00 1300.00 Arrears of DA", String.Join(" ", {"da", "HillAllow", "TotEar", "TotDedu", "NetPay", "HORmrk"}.Select(Function(c) Field(strReply, "TBLCONTROL/" & c))))
        arrRes = Fetch("evOprtnTag=V", "TBLCONTROL/EmpNo=R2")
        Assert.Equal("1 V017", arrRes(0) & " " & MessageIDs(arrRes(1)))
    End Sub

    ''' <summary>
    ''' After the month is posted, the fetch answers 0 with the posting message. A change and a new
    ''' bill for R2 both answer 0. The table keeps its one row with DA 1200, and the view still
    ''' shows 1200.
    ''' </summary>
    <Fact>
    Public Sub PostedMonthIsNotChanged()
        Save("evOprtnTag=NC", "TBLCONTROL/da=1200")
        FASExecutionTests.Post()
        Dim arrRes() As String = Fetch()
        Assert.Equal("0 Can Not Update After FASPosting", arrRes(0) & " " & Field(arrRes(1), "ERRMSG//MSGVALUE"))
        Assert.Equal("0 0", Save("evOprtnTag=MC", "TBLCONTROL/da=5000")(0) & " " & Save("evOprtnTag=NC", "TBLCONTROL/EmpNo=R2", "TBLCONTROL/da=5000")(0))
        Assert.Equal("1200.00 1", Query("SELECT DA || ' ' || COUNT(*) FROM PAY_tSuplBill"))
        Assert.Equal("1200.00", Field(Fetch("evOprtnTag=V")(1), "TBLCONTROL/da"))
    End Sub
End Class
