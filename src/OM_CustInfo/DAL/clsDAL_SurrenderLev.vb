Imports System.Globalization
Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The encashment of surrendered leave (OM_SurrenderLev), in PAY_tLeaveSurrender, one per employee and
''' pay month (CalcYr, CalcMonth): the surrendered days are paid at the employee's monthly pay, his
''' approved basic pay (PAY_tPayMst) and the DA on it at the rate in force on the surrender date
''' (PAY_tDAMst), divided by the days of the pay month; the LTA amount of the request is paid with it.
''' Posting puts the branch's encashments of a month on the pay bill (PAY_tPayBill), to each employee's
''' salary account (SAM_tEmpMaster.SBNO).
''' </summary>
Public Class clsDAL_SurrenderLev
    Inherits clsDAL_PayBase
    Private Const MonthWhere As String = " WHERE CalcYr = CAST(@Yr AS INTEGER) AND CalcMonth = CAST(@Mon AS INTEGER)"

    ''' <summary>
    ''' Computes the encashment of intDays days surrendered on strSurDate by employee strEmpNo of branch
    ''' strBrID, paid in month strCalcMonth (1 to 12) of intCalcYr, for the LFC block intBlockYrFrm to
    ''' intBlockYrTo, and records it (replacing one of that month not posted yet): BasicAmt = Basic x
    ''' days / days of the month, DAAmt = Basic x DAFactor / 100 x days / days of the month, each to
    ''' 0.01, Amount their sum. "-1" with the row; "0" when the employee has no approved pay, no DA rate
    ''' is in force on strSurDate, the month is not one, or that month's encashment is posted.
    ''' </summary>
    Public Function FnSurrenderCalc(ByVal strEmpNo As String, ByVal strBrID As String, ByVal intDays As Short, ByVal strCalcMonth As String, ByVal intCalcYr As Short,
                                    ByVal strSurDate As String, ByVal intBlockYrFrm As Short, ByVal intBlockYrTo As Short, ByVal strReference As String,
                                    ByVal dblLTAAmt As Double, ByVal strUnqID As String) As String()
        Dim objBasic As Object = FnBasicPay(strUnqID, strEmpNo)
        Dim objDA As Object = FnDAFactorOn(strUnqID, strSurDate)
        Dim intMonth As Integer
        If objBasic Is Nothing OrElse objDA Is Nothing OrElse Not Integer.TryParse(strCalcMonth, intMonth) OrElse intMonth < 1 OrElse intMonth > 12 Then Return DAComCon.FuncResult("0")
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM PAY_tLeaveSurrender" & MonthWhere & " AND EmpNo = @Emp AND Posted = 'Y'",
                                      "@Yr", intCalcYr, "@Mon", intMonth, "@Emp", strEmpNo)) > 0 Then Return DAComCon.FuncResult("0")
        Dim intMonthDays As Integer = DateTime.DaysInMonth(intCalcYr, intMonth)
        Dim decBasicAmt As Decimal = Math.Round(FnNum(objBasic) * intDays / intMonthDays, 2, MidpointRounding.AwayFromZero)
        Dim decDAAmt As Decimal = Math.Round(FnNum(objBasic) * FnNum(objDA) / 100D * intDays / intMonthDays, 2, MidpointRounding.AwayFromZero)
        objTxn.FuncExecNonQuery(strUnqID, "INSERT OR REPLACE INTO PAY_tLeaveSurrender (EmpNo, CalcYr, CalcMonth, BranchID, SurDate, SurNoofDays, BlockYrFrm, BlockYrTo, Reference," &
                                " Basic, DAFactor, MonthDays, BasicAmt, DAAmt, Amount, LTAAmt, Posted) VALUES (@Emp, @Yr, @Mon, @Br, @SurDt, @Days, @BlkFrm, @BlkTo, @Ref," &
                                " @Basic, @DA, @MonDays, @BasicAmt, @DAAmt, @Amt, @LTA, 'N')",
                                "@Emp", strEmpNo, "@Yr", intCalcYr, "@Mon", intMonth, "@Br", strBrID, "@SurDt", strSurDate, "@Days", intDays, "@BlkFrm", intBlockYrFrm,
                                "@BlkTo", intBlockYrTo, "@Ref", strReference, "@Basic", objBasic, "@DA", objDA, "@MonDays", intMonthDays, "@BasicAmt", FnAmt(decBasicAmt),
                                "@DAAmt", FnAmt(decDAAmt), "@Amt", FnAmt(decBasicAmt + decDAAmt), "@LTA", FnAmt(CDec(dblLTAAmt)))
        Return FnFetch(strUnqID, "SELECT * FROM PAY_tLeaveSurrender" & MonthWhere & " AND EmpNo = @Emp", "@Yr", intCalcYr, "@Mon", intMonth, "@Emp", strEmpNo)
    End Function

    ''' <summary>
    ''' The pay figures of the encashment of employee strEmpNo paid in month strMonth of strYear: Basic
    ''' and DA its BasicAmt and DAAmt, TotEar and NetPay them with the LTA amount, TotDedu and the other
    ''' allowances and recoveries 0; "0" when there is none.
    ''' </summary>
    Public Function FnFetchPayProc(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strYear As String, ByVal strMonth As String) As String()
        Dim arrNil() As String = {"SpPay", "HRA", "SplAllow", "CCA", "ConveyAllow", "CashAllow", "WashAllow", "DeputAllow", "TotDedu", "FestAdv", "LIC", "GrpIns", "RecDep", "Pf",
                                  "VolPF", "SSLPrin", "SSLInt", "HBA1", "HBA2", "HBA3", "HBA4", "HBAInt", "VechAdv", "ScrInt", "Quarters", "IncTax", "OtherRec"}
        Return FnFetch(strUnqID, "SELECT BasicAmt AS Basic, DAAmt AS DA, printf('%.2f', Amount + LTAAmt) AS TotEar, printf('%.2f', Amount + LTAAmt) AS NetPay, " &
                          String.Join(", ", arrNil.Select(Function(c) "'0' AS " & c)) & " FROM PAY_tLeaveSurrender" & MonthWhere & " AND EmpNo = @Emp",
                          "@Yr", strYear, "@Mon", strMonth, "@Emp", strEmpNo)
    End Function

    ''' <summary>
    ''' Whether the encashments of branch strBrID for month strMonth of strYear not posted yet can be
    ''' posted (strDate, the posting date, is not read): "-1" with their employees and salary accounts
    ''' (EmpNo, SBNO); "0" with those of them that have no salary account.
    ''' </summary>
    Public Function FnChkAcctID(ByVal strUnqID As String, ByVal strMonth As String, ByVal strYear As String, ByVal strBrID As String, ByVal strDate As String) As String()
        Dim arrRes() As String = FnFetch(strUnqID, "SELECT s.EmpNo, IFNULL(e.SBNO, '') AS SBNO FROM PAY_tLeaveSurrender s LEFT JOIN SAM_tEmpMaster e ON e.EmpNo = s.EmpNo" &
                                            MonthWhere & " AND s.BranchID = @Br AND s.Posted = 'N' AND IFNULL(e.SBNO, '') = ''", "@Yr", strYear, "@Mon", strMonth, "@Br", strBrID)
        If arrRes(0) = "-1" Then Return DAComCon.FuncResult("0", arrRes(1))
        Return FnFetch(strUnqID, "SELECT s.EmpNo, e.SBNO FROM PAY_tLeaveSurrender s JOIN SAM_tEmpMaster e ON e.EmpNo = s.EmpNo" & MonthWhere & " AND s.BranchID = @Br AND s.Posted = 'N'",
                          "@Yr", strYear, "@Mon", strMonth, "@Br", strBrID).Select(Function(s, i) If(i = 0, "-1", s)).ToArray()
    End Function

    ''' <summary>
    ''' Posts the encashments of branch strBrID for month strMonth of strYear not posted yet to the pay
    ''' bill as of strAsonDate by strUsrID: a PAY_tPayBill row each (Purpose SURRENDER, the amount with
    ''' the LTA amount, to the employee's salary account), and marks them posted. "-1"; "0" when none
    ''' waits to be posted.
    ''' </summary>
    Public Function FnPayBillPost(ByVal strUnqID As String, ByVal strBrID As String, ByVal strMonth As String, ByVal strYear As String, ByVal strAsonDate As String, ByVal strUsrID As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO PAY_tPayBill (BranchID, EmpNo, Year, Month, AsonDate, Purpose, Amount, SBNO, PostedBy)" &
                                                         " SELECT s.BranchID, s.EmpNo, s.CalcYr, s.CalcMonth, @Ason, 'SURRENDER', printf('%.2f', s.Amount + s.LTAAmt), e.SBNO, @Usr" &
                                                         " FROM PAY_tLeaveSurrender s LEFT JOIN SAM_tEmpMaster e ON e.EmpNo = s.EmpNo" & MonthWhere & " AND s.BranchID = @Br AND s.Posted = 'N'",
                                                         "@Ason", strAsonDate, "@Usr", strUsrID, "@Yr", strYear, "@Mon", strMonth, "@Br", strBrID)
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE PAY_tLeaveSurrender SET Posted = 'Y'" & MonthWhere & " AND BranchID = @Br AND Posted = 'N'", "@Yr", strYear, "@Mon", strMonth, "@Br", strBrID)
        Return FnDone(intRows)
    End Function
End Class
End Namespace
