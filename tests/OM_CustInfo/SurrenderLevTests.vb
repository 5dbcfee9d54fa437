Imports Xunit

''' <summary>
''' The encashment of surrendered leave, OM_SurrenderLev, through the start: the amount from the
''' employee's pay and the DA rate in force, and its posting to the pay bill.
''' </summary>
Public Class SurrenderLevTests
    Private Const Scr As String = "OM_SurrenderLev"

    Public Sub New()
        FreshDB()
        PerBenefitTests.Payroll()
        ' DA rate 1, 42 per cent from 2026-01-01, is in force before any test runs; tests add
        ' later rates themselves.
        DARate("1", "42", "2026-01-01")
    End Sub

    ''' <summary>
    ''' DA rate strDAID of strFactor per cent from strDate, saved and (with blnApprove) approved.
    ''' </summary>
    Private Shared Sub DARate(ByVal strDAID As String, ByVal strFactor As String, ByVal strDate As String, Optional ByVal blnApprove As Boolean = True)
        Dim arrSet() As String = {"TBLCONTROL/DAID=" & strDAID, "TBLCONTROL/DAFactor=" & strFactor, "TBLCONTROL/DADt=" & strDate}
        ' With blnApprove False the rate is only saved, so it waits and is not in force for the
        ' calculation.
        If blnApprove Then
            Approved("OM_DAdetails", "dadetails_new.xml", arrSet)
        Else
            [Call]("OM_DAdetails", "FnSetToDB", Request("dadetails_new.xml", arrSet), "false")
        End If
    End Sub

    ''' <summary>
    ''' Calc answers only the message text of the save, such as "Calculated Successfully" or
    ''' "Error".
    ''' </summary>
    Private Shared Function Calc(ParamArray arrSet() As String) As String
        Return Field([Call](Scr, "FnSetToDB", Request("surrenderlev_new.xml", arrSet), "false")(1), "ERRMSG//MSGVALUE")
    End Function

    Private Shared Function Amounts() As String
        Return Query("SELECT group_concat(CalcMonth || ' ' || DAFactor || ' ' || BasicAmt || ' ' || DAAmt || ' ' || Amount, '|') FROM PAY_tLeaveSurrender")
    End Function

    ''' <summary>
    ''' FnCheckValidation is called for branch 01, month 12 of 2026, ending on 2026-12-31.
    ''' </summary>
    Private Shared Function Check() As String()
        Return [Call](Scr, "FnCheckValidation", "", "01", "12", "2026", "2026-12-31")
    End Function

    ''' <summary>
    ''' The December amounts are Basic 6451.61 and DA 6451.61 × 42% = 2709.68, with NetPay as their
    ''' sum, 9161.29. Posting (V328) writes one SURRENDER row for R1 with that amount and salary
    ''' account SB200. A second posting answers V329, and a later calculation answers Error.
    ''' </summary>
    <Fact>
    Public Sub EncashmentIsComputedShownAndPosted()
        Assert.Equal("Calculated Successfully", Calc())
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("surrenderlev_new.xml", "evOprtnTag=V"))(1)
        Assert.Equal("6451.61 2709.68 9161.29 0", String.Join(" ", {"Basic", "DA", "NetPay", "HRA"}.Select(Function(c) Field(strReply, "TBLCONTROL/" & c))))
        Assert.Equal("-1", Check()(0))
        Assert.Equal("V328", MessageIDs([Call](Scr, "FnPayPosting", Request("surrenderlev_new.xml"), "false")(1)))
        Assert.Equal("R1 9161.29 SB200", Query("SELECT EmpNo || ' ' || Amount || ' ' || SBNO FROM PAY_tPayBill WHERE Purpose = 'SURRENDER' AND Year = 2026 AND Month = 12"))
        Assert.Equal("V329", MessageIDs([Call](Scr, "FnPayPosting", Request("surrenderlev_new.xml"), "false")(1)))
        Assert.Equal("Error", Calc())
    End Sub

    ''' <summary>
    ''' Rate 2 (46 from July) is approved, but rate 3 (50 from November) is not. The June surrender
    ''' for month 2 keeps 42: 7142.86 × 42% = 3000.00, giving 10142.86 in all. December takes 46:
    ''' 6451.61 × 46% = 2967.74, giving 9419.35 in all. The two basics stand as 28 to 31, the day
    ''' counts of February and December. With five days and 2500 LTA, TotEar 7209.68 is 2500 plus
    ''' 4709.68, which is half of 9419.35.
    ''' </summary>
    <Fact>
    Public Sub AmountIsPayPerDayOfTheMonthAtTheDARateInForce()
        DARate("2", "46", "2026-07-01")
        DARate("3", "50", "2026-11-01", False)
        Calc("TBLCONTROL/SurDate=2026-06-30", "TBLCONTROL/CalcMonth=2")
        Calc()
        Assert.Equal("2 42 7142.86 3000.00 10142.86|12 46 6451.61 2967.74 9419.35", Amounts())
        Calc("TBLCONTROL/SurNoofDays=5", "TBLCONTROL/LTAAmt=2500")
        Assert.Equal("7209.68", Field([Call](Scr, "FnFetchFrmDB", Request("surrenderlev_new.xml", "evOprtnTag=V"))(1), "TBLCONTROL/TotEar"))
    End Sub

    ''' <summary>
    ''' A date before the first rate and the employee R2 both answer Error, and R2's view then
    ''' answers 1 with V017. Blanking R1's SBNO still lets the calculation run, but the check then
    ''' answers 0.
    ''' </summary>
    <Fact>
    Public Sub NoPayNoRateOrNoSalaryAccountIsRefused()
        Assert.Equal("Error", Calc("TBLCONTROL/SurDate=2025-12-31"))
        Assert.Equal("Error", Calc("TBLCONTROL/EmpNo=R2"))
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("surrenderlev_new.xml", "evOprtnTag=V"))
        Assert.Equal("1 V017", arrRes(0) & " " & MessageIDs(arrRes(1)))
        Query("UPDATE SAM_tEmpMaster SET SBNO = '' WHERE EmpNo = 'R1'")
        Calc()
        Assert.Equal("0", Check()(0))
    End Sub

    ''' <summary>
    ''' An unknown constitution code XX on the onchange event answers 0 with V002.
    ''' </summary>
    <Fact>
    Public Sub UnknownConstitutionCodeIsNamed()
        Dim arrRes() As String = [Call](Scr, "FnCallFrmUIEvent", Request("surrenderlev_new.xml", "CUS_tCusMst/ConstCode=XX"), "TXTConstCode", "onchange")
        Assert.Equal("0 V002", arrRes(0) & " " & MessageIDs(arrRes(1)))
    End Sub
End Class
