Imports System.Globalization
Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' What the pay run and pay bill DAL classes share (OM_PayProcess, OM_LeaveCalculation, OM_Billupdation,
''' OM_SuplBillupdation, OM_FASExecution): an employee's pay of a month, one row per EmpNo, Year and
''' Month in PAY_tSalary (the monthly pay bill, written by the run or entered by hand) or PAY_tSuplBill
''' (the supplementary bill), each with its earnings, deductions, TotEar, TotDedu and NetPay; the runs
''' of a month (PAY_tPayRun) and the month's posting to the accounts (PAY_tFASPost), after which the
''' month's bills of the branch are not changed. Amounts are stored to 0.01.
''' </summary>
Public MustInherit Class clsDAL_PaySheet
    Inherits clsDAL_PayBase
    ''' <summary>The earnings of a pay row; TotEar is their sum.</summary>
    Protected Shared ReadOnly Earnings() As String = {"Basic", "SpPay", "GradPay", "DA", "HRA", "CCA", "HillAllow", "SplAllow", "ConveyAllow", "CashAllow", "WashAllow", "NewsAllow", "DeputAllow"}
    ''' <summary>The deductions of a pay row; TotDedu is their sum, NetPay TotEar less TotDedu.</summary>
    Protected Shared ReadOnly Deductions() As String = {"Pf", "VolPF", "GrpIns", "RecDep", "LIC", "Quarters", "IncTax", "ProfTAX", "FestAdv", "SSLPrin", "SSLInt", "SSLPrin2", "SSLInt2",
        "HBA1", "HBA2", "HBA3", "HBA4", "HBAAccu", "RHFL", "VechAdv", "ScrInt", "CarAdv", "CarInt", "CompLoan", "CompLoanInt", "AdhocInt", "OtherRec", "OtherRec2", "OtherRec3", "OtherRec4",
        "GLother1", "GLother2", "GLother3", "GLother4"}
    ''' <summary>The loan types of SAM_tEmpLoan whose instalment and interest have columns of their own;
    ''' other loans are recovered under OtherRec.</summary>
    Private Shared ReadOnly LoanCols As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"HBL", {"HBA1", "HBAAccu"}}, {"VEH", {"VechAdv", "ScrInt"}}, {"SSL", {"SSLPrin", "SSLInt"}}, {"FEST", {"FestAdv", "FestAdv"}},
        {"CAR", {"CarAdv", "CarInt"}}, {"COMP", {"CompLoan", "CompLoanInt"}}}
    Protected Const SheetWhere As String = " WHERE EmpNo = @Emp AND Year = CAST(@Yr AS INTEGER) AND Month = CAST(@Mon AS INTEGER)"

    ''' <summary>
    ''' "Y" when the pay of branch strBrID for month strMonth of strYear is posted to the accounts.
    ''' </summary>
    Protected Function FnPosted(ByVal strUnqID As String, ByVal strBrID As String, ByVal strYear As String, ByVal strMonth As String) As String
        Return If(CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM PAY_tFASPost WHERE BranchID = @Br AND Year = CAST(@Yr AS INTEGER) AND Month = CAST(@Mon AS INTEGER)",
                                             "@Br", strBrID, "@Yr", strYear, "@Mon", strMonth)) > 0, "Y", "N")
    End Function

    ''' <summary>
    ''' "-1" with DataSet XML whose first cell (FASPosted) is "Y" when the month's pay of the branch is
    ''' posted to the accounts, else "N".
    ''' </summary>
    Protected Function FnPostedAnswer(ByVal strUnqID As String, ByVal strBrID As String, ByVal strYear As String, ByVal strMonth As String) As String()
        Return FnFetch(strUnqID, "SELECT @P AS FASPosted", "@P", FnPosted(strUnqID, strBrID, strYear, strMonth))
    End Function

    ''' <summary>
    ''' Stores the pay of the screen XML (TBLCONTROL; HBAInt as HBAAccu, HORmrk and BRRmrk as
    ''' HO_Remarks and BR_Remarks) of employee strEmpNo of branch strBrID for month strMonth of strYear
    ''' in strTable, new (blnNew) or changing the stored row (a figure left blank stays as stored, or 0
    ''' in a new row); TotEar, TotDedu and NetPay are computed from the figures. "-1"; "0" when the month is posted for the branch, a new row is stored
    ''' already (in any branch), a change finds none of the branch, or strEmpNo is not an employee of the branch.
    ''' </summary>
    Protected Function FnSaveSheet(ByVal strUnqID As String, ByVal strTable As String, ByVal strBrID As String, ByVal strEmpNo As String, ByVal strYear As String,
                                   ByVal strMonth As String, ByVal strXML As String, ByVal blnNew As Boolean) As String()
        If FnPosted(strUnqID, strBrID, strYear, strMonth) = "Y" Then Return DAComCon.FuncResult("0")
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tEmpMaster WHERE EmpNo = @Emp AND BranchId = @Br", "@Emp", strEmpNo, "@Br", strBrID)) = 0 Then Return DAComCon.FuncResult("0")
        Dim dtOld As DataTable = objTxn.FuncGetDataSet(strUnqID, "SELECT * FROM " & strTable & SheetWhere & If(blnNew, "", " AND BranchID = @Br"), "@Emp", strEmpNo, "@Yr", strYear, "@Mon", strMonth, "@Br", strBrID).Tables(0)
        If (dtOld.Rows.Count > 0) = blnNew Then Return DAComCon.FuncResult("0")
        Dim drPay As DataRow = FnXMLRow(strXML, "TBLCONTROL")
        For Each arrName() As String In {New String() {"HBAInt", "HBAAccu"}, New String() {"HORmrk", "HO_Remarks"}, New String() {"BRRmrk", "BR_Remarks"}}
            If drPay.Table.Columns.Contains(arrName(0)) AndAlso Not drPay.Table.Columns.Contains(arrName(1)) Then drPay.Table.Columns(arrName(0)).ColumnName = arrName(1)
        Next
        Dim drRow As DataRow = If(blnNew, FnNewRow(), dtOld.Rows(0))
        For Each strCol As String In Earnings.Concat(Deductions).Concat({"HO_Remarks", "BR_Remarks"})
            If Not drRow.Table.Columns.Contains(strCol) Then drRow.Table.Columns.Add(strCol)
            If drPay.Table.Columns.Contains(strCol) AndAlso Convert.ToString(drPay(strCol)).Trim() <> "" Then
                drRow(strCol) = If(strCol.EndsWith("_Remarks"), drPay(strCol), FnAmt(FnNum(drPay(strCol))))
            ElseIf Not strCol.EndsWith("_Remarks") AndAlso IsDBNull(drRow(strCol)) Then
                drRow(strCol) = FnAmt(0)
            End If
        Next
        FnTotals(drRow)
        For Each arrSet() As Object In {New Object() {"BranchID", strBrID}, New Object() {"EmpNo", strEmpNo}, New Object() {"Year", CInt(strYear)}, New Object() {"Month", CInt(strMonth)}}
            If Not drRow.Table.Columns.Contains(arrSet(0)) Then drRow.Table.Columns.Add(arrSet(0))
            drRow(arrSet(0)) = arrSet(1)
        Next
        If blnNew Then
            If Not drRow.Table.Columns.Contains("Source") Then drRow.Table.Columns.Add("Source")
            drRow("Source") = "BILL"
            objTxn.FuncInsertRow(strUnqID, strTable, drRow)
        Else
            objTxn.FuncUpdateRow(strUnqID, strTable, drRow, "EmpNo, Year, Month")
        End If
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Stores the pay of the screen XML (TBLCONTROL EmpNo, Year, month and the pay figures) as the
    ''' employee's pay of that month entered by hand (FnSaveSheet), in TBLCONTROL's BranchID or else the
    ''' employee's branch: "-1"; "0" when he has pay of the month or is not an employee of that branch, or the month is
    ''' posted.
    ''' </summary>
    Public Overloads Function FuncCus_sInsCusMst(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drCtl As DataRow = FnXMLRow(strXML, "TBLCONTROL")
        Dim strBrID As String = If(drCtl.Table.Columns.Contains("BranchID"), Convert.ToString(drCtl("BranchID")),
                                   Convert.ToString(objTxn.FuncExecScalar(strUnqID, "SELECT BranchId FROM SAM_tEmpMaster WHERE EmpNo = @Emp", "@Emp", drCtl("EmpNo"))))
        Return FnSaveSheet(strUnqID, "PAY_tSalary", strBrID, drCtl("EmpNo"), drCtl("Year"), drCtl("month"), strXML, True)
    End Function

    ''' <summary>
    ''' Sets TotEar, TotDedu and NetPay of a pay row from its earnings and deductions.
    ''' </summary>
    Private Shared Sub FnTotals(ByVal drRow As DataRow)
        Dim decEar As Decimal = Earnings.Sum(Function(c) FnNum(drRow(c)))
        Dim decDed As Decimal = Deductions.Sum(Function(c) FnNum(drRow(c)))
        For Each arrSet() As Object In {New Object() {"TotEar", decEar}, New Object() {"TotDedu", decDed}, New Object() {"NetPay", decEar - decDed}}
            If Not drRow.Table.Columns.Contains(arrSet(0)) Then drRow.Table.Columns.Add(arrSet(0))
            drRow(arrSet(0)) = FnAmt(arrSet(1))
        Next
    End Sub

    ''' <summary>
    ''' The pay slip of employee strEmpNo for month strMonth of strYear in PAY_tSalary: the pay columns
    ''' the pay screens show (HBAAccu as HBAInt); "0" when there is none.
    ''' </summary>
    Public Function FnFetchPayProc(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strYear As String, ByVal strMonth As String) As String()
        Return FnFetch(strUnqID, "SELECT *, HBAAccu AS HBAInt FROM PAY_tSalary" & SheetWhere, "@Emp", strEmpNo, "@Yr", strYear, "@Mon", strMonth)
    End Function

    ''' <summary>
    ''' Whether month strMonth of strYear may be run: "-1" with DataSet XML whose first cell is "CY" when
    ''' it is run already, "PN" when months have been run but not the month before it, else "OK".
    ''' </summary>
    Public Function FnCheckPayProc(ByVal strUnqID As String, ByVal strMonth As String, ByVal strYear As String) As String()
        Dim intMon As Integer = CInt(strYear) * 12 + CInt(strMonth) - 1
        Return FnFetch(strUnqID, "SELECT CASE WHEN EXISTS (SELECT 1 FROM PAY_tPayRun WHERE Year * 12 + Month - 1 = @M) THEN 'CY'" &
                       " WHEN EXISTS (SELECT 1 FROM PAY_tPayRun) AND NOT EXISTS (SELECT 1 FROM PAY_tPayRun WHERE Year * 12 + Month - 1 = @M - 1) THEN 'PN' ELSE 'OK' END AS RunState", "@M", intMon)
    End Function

    ''' <summary>
    ''' Runs the pay of month strMonth of strYear (see the class summary of the run in README) for every
    ''' approved employee with an approved pay master in force by the month's end and no pay row of the
    ''' month yet, of branch strBrID (all when ""); with strLevType, each earning is reduced by the days
    ''' of approved leave of that type taken in the month (from SAM_tEmpLeaveDetl FromDt in the month)
    ''' over the days of the month. Writes the PAY_tSalary rows, takes the loan and income-tax
    ''' instalments off their balances and records the run; "-1" with the rows (EmpNo, TotEar, TotDedu,
    ''' NetPay), "0" with none when no employee was run.
    ''' </summary>
    Protected Function FnRunPay(ByVal strUnqID As String, ByVal strMonth As String, ByVal strYear As String, ByVal strBrID As String, ByVal strLevType As String, ByVal strSource As String) As String()
        Dim dtFirst As New DateTime(CInt(strYear), CInt(strMonth), 1)
        Dim strFirst As String = dtFirst.ToString("yyyy-MM-dd"), strLast As String = dtFirst.AddMonths(1).AddDays(-1).ToString("yyyy-MM-dd")
        Dim intDays As Integer = DateTime.DaysInMonth(dtFirst.Year, dtFirst.Month)
        Dim decDA As Decimal = FnNum(FnDAFactorOn(strUnqID, strLast))
        Dim dtEmp As DataTable = objTxn.FuncGetDataSet(strUnqID, "SELECT e.EmpNo, e.BranchId AS EmpBr, IFNULL(e.EmpDesig, '') AS EmpDesig, p.Basic, p.SplPay, p.GradPay, p.CshAllow, p.SplAlow, p.ConveyAlow, p.Washalow," &
            " p.NewsAllow, p.Qtrs, p.QrtAllow, p.Hra, p.Gis, p.GISValueDt, p.Vpf, p.VPFValueDt, p.Rd, p.RDValueDt, b.HRAOff, b.HRAClkSub, b.CCA AS BrCCA, b.MaxCCAOff," &
            " b.MaxCCAClk, b.MaxCCASub, b.HillAllOff, b.HillAllClkSub, b.MAxHillAllOff, b.MaxHillAllClkSub FROM SAM_tEmpMaster e JOIN PAY_tPayMst p ON p.EmpNo = e.EmpNo AND p.Approve = 'Y'" &
            " LEFT JOIN SAM_tBrMst b ON b.BrID = e.BranchId WHERE e.Approve = 'Y' AND IFNULL(p.ValueDt, '') <= @Last AND (@Br = '' OR e.BranchId = @Br)" &
            " AND NOT EXISTS (SELECT 1 FROM PAY_tSalary s WHERE s.EmpNo = e.EmpNo AND s.Year = @Yr AND s.Month = @Mon) ORDER BY e.EmpNo",
            "@Last", strLast, "@Br", strBrID, "@Yr", dtFirst.Year, "@Mon", dtFirst.Month).Tables(0)
        For Each drEmp As DataRow In dtEmp.Rows
            Dim dicPay As Dictionary(Of String, Decimal) = Earnings.Concat(Deductions).ToDictionary(Function(c) c, Function(c) 0D, StringComparer.OrdinalIgnoreCase)
            Dim strClass As String = If(drEmp("EmpDesig").ToString().StartsWith("Off", StringComparison.OrdinalIgnoreCase), "Off",
                                     If(drEmp("EmpDesig").ToString().StartsWith("Sub", StringComparison.OrdinalIgnoreCase), "Sub", "Clk"))
            Dim decBasic As Decimal = FnNum(drEmp("Basic"))
            dicPay("Basic") = decBasic
            dicPay("SpPay") = FnNum(drEmp("SplPay"))
            dicPay("GradPay") = FnNum(drEmp("GradPay"))
            dicPay("DA") = decBasic * decDA / 100D
            If FnFlag(drEmp("Hra")) AndAlso Not FnFlag(drEmp("Qtrs")) Then dicPay("HRA") = decBasic * FnNum(drEmp(If(strClass = "Off", "HRAOff", "HRAClkSub"))) / 100D
            If FnFlag(drEmp("BrCCA")) Then dicPay("CCA") = FnNum(drEmp(If(strClass = "Off", "MaxCCAOff", If(strClass = "Sub", "MaxCCASub", "MaxCCAClk"))))
            dicPay("HillAllow") = Math.Min(decBasic * FnNum(drEmp(If(strClass = "Off", "HillAllOff", "HillAllClkSub"))) / 100D, FnNum(drEmp(If(strClass = "Off", "MAxHillAllOff", "MaxHillAllClkSub"))))
            dicPay("SplAllow") = FnNum(drEmp("SplAlow"))
            dicPay("ConveyAllow") = FnNum(drEmp("ConveyAlow"))
            dicPay("CashAllow") = FnNum(drEmp("CshAllow"))
            dicPay("WashAllow") = FnNum(drEmp("Washalow"))
            dicPay("NewsAllow") = FnNum(drEmp("NewsAllow"))
            Dim decLeave As Decimal = 0
            If strLevType <> "" Then
                decLeave = FnNum(objTxn.FuncExecScalar(strUnqID, "SELECT IFNULL(SUM(CAST(d.TakenDays AS REAL)), 0) FROM SAM_tEmpLeave l JOIN SAM_tEmpLeaveDetl d ON d.LeaveID = l.LeaveID" &
                    " WHERE l.EmpNo = @Emp AND l.LevTyp = @Lev AND l.Approve = 'Y' AND d.FromDt BETWEEN @First AND @Last", "@Emp", drEmp("EmpNo"), "@Lev", strLevType, "@First", strFirst, "@Last", strLast))
                For Each strCol As String In Earnings
                    dicPay(strCol) = dicPay(strCol) * (intDays - decLeave) / intDays
                Next
            End If
            If FnNum(drEmp("Gis")) > 0 AndAlso FnText(drEmp("GISValueDt")) <= strLast Then dicPay("GrpIns") = FnNum(drEmp("Gis"))
            If FnNum(drEmp("Vpf")) > 0 AndAlso FnText(drEmp("VPFValueDt")) <= strLast Then dicPay("VolPF") = FnNum(drEmp("Vpf"))
            If FnNum(drEmp("Rd")) > 0 AndAlso FnText(drEmp("RDValueDt")) <= strLast Then dicPay("RecDep") = FnNum(drEmp("Rd"))
            If FnFlag(drEmp("Qtrs")) Then dicPay("Quarters") = FnNum(drEmp("QrtAllow"))
            FnInstalments(strUnqID, drEmp("EmpNo"), strFirst, strLast, dtFirst, dicPay)
            Dim drRow As DataRow = FnNewRow("EmpNo", drEmp("EmpNo"), "BranchID", drEmp("EmpBr"), "Year", dtFirst.Year, "Month", dtFirst.Month,
                                            "DAFactor", FnAmt(decDA), "Source", strSource, "LevType", strLevType, "LeaveDays", decLeave.ToString(CultureInfo.InvariantCulture))
            For Each kvPay As KeyValuePair(Of String, Decimal) In dicPay
                drRow.Table.Columns.Add(kvPay.Key)
                drRow(kvPay.Key) = FnAmt(kvPay.Value)
            Next
            FnTotals(drRow)
            objTxn.FuncInsertRow(strUnqID, "PAY_tSalary", drRow)
        Next
        If dtEmp.Rows.Count = 0 Then Return DAComCon.FuncResult("0", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID, "SELECT EmpNo, TotEar, TotDedu, NetPay FROM PAY_tSalary WHERE 0")))
        objTxn.FuncExecNonQuery(strUnqID, "INSERT OR REPLACE INTO PAY_tPayRun (Year, Month, BranchID, RunType, LevType) VALUES (@Yr, @Mon, @Br, @Src, @Lev)",
                                "@Yr", dtFirst.Year, "@Mon", dtFirst.Month, "@Br", strBrID, "@Src", strSource, "@Lev", strLevType)
        Return FnFetch(strUnqID, "SELECT EmpNo, TotEar, TotDedu, NetPay FROM PAY_tSalary WHERE Year = @Yr AND Month = @Mon AND Source = @Src AND (@Br = '' OR BranchID = @Br) ORDER BY EmpNo",
                       "@Yr", dtFirst.Year, "@Mon", dtFirst.Month, "@Src", strSource, "@Br", strBrID)
    End Function

    ''' <summary>
    ''' Adds to dicPay the month's instalments of the employee's approved loans (SAM_tEmpLoan started by
    ''' the month's end with a balance: the first instalment InsAmount, later ones RestInsAmt, at most
    ''' the balance, and a month's interest BalAmount x RtInt / 1200), income tax (SAM_tEmpIncomeTax in
    ''' force in the month: MonDed, at most the Balance) and professional tax (SAM_tEmpProfTax in force:
    ''' InstalAmount in every k-th month from FromDt, k the months FromDt to ToDt over NoOfInstal), and
    ''' takes the loan and income-tax instalments off their balances.
    ''' </summary>
    Private Sub FnInstalments(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strFirst As String, ByVal strLast As String, ByVal dtFirst As DateTime, ByVal dicPay As Dictionary(Of String, Decimal))
        Dim dtLoan As DataTable = objTxn.FuncGetDataSet(strUnqID, "SELECT * FROM SAM_tEmpLoan WHERE EmpNo = @Emp AND Approve = 'Y' AND IFNULL(StartDt, '') <= @Last AND CAST(BalAmount AS REAL) > 0",
                                                          "@Emp", strEmpNo, "@Last", strLast).Tables(0)
        For Each drLoan As DataRow In dtLoan.Rows
            Dim arrCol() As String = If(LoanCols.ContainsKey(drLoan("LoanType").ToString()), LoanCols(drLoan("LoanType").ToString()), {"OtherRec", "OtherRec"})
            Dim decBal As Decimal = FnNum(drLoan("BalAmount"))
            Dim decInst As Decimal = Math.Min(FnNum(If(FnNum(drLoan("CurInstall")) = 0 OrElse FnNum(drLoan("RestInsAmt")) = 0, drLoan("InsAmount"), drLoan("RestInsAmt"))), decBal)
            dicPay(arrCol(0)) += decInst
            dicPay(arrCol(1)) += Math.Round(decBal * FnNum(drLoan("RtInt")) / 1200D, 2, MidpointRounding.AwayFromZero)
            objTxn.FuncExecNonQuery(strUnqID, "UPDATE SAM_tEmpLoan SET BalAmount = @Bal, CurInstall = CAST(IFNULL(CurInstall, 0) AS INTEGER) + 1 WHERE EmpNo = @Emp AND LoanID = @ID AND Approve = 'Y'",
                                    "@Bal", FnAmt(decBal - decInst), "@Emp", strEmpNo, "@ID", drLoan("LoanID"))
        Next
        Dim dtTax As DataTable = objTxn.FuncGetDataSet(strUnqID, "SELECT * FROM SAM_tEmpIncomeTax WHERE EmpNo = @Emp AND Approve = 'Y' AND IFNULL(StDt, '') <= @Last" &
                                                         " AND (IFNULL(EndDt, '') = '' OR EndDt >= @First) AND CAST(Balance AS REAL) > 0", "@Emp", strEmpNo, "@Last", strLast, "@First", strFirst).Tables(0)
        For Each drTax As DataRow In dtTax.Rows
            Dim decTax As Decimal = Math.Min(FnNum(drTax("MonDed")), FnNum(drTax("Balance")))
            dicPay("IncTax") += decTax
            objTxn.FuncExecNonQuery(strUnqID, "UPDATE SAM_tEmpIncomeTax SET Balance = @Bal, CurrnInst = CAST(IFNULL(CurrnInst, 0) AS INTEGER) + 1 WHERE EmpNo = @Emp AND TaxID = @ID AND Approve = 'Y'",
                                    "@Bal", FnAmt(FnNum(drTax("Balance")) - decTax), "@Emp", strEmpNo, "@ID", drTax("TaxID"))
        Next
        Dim dtProf As DataTable = objTxn.FuncGetDataSet(strUnqID, "SELECT * FROM SAM_tEmpProfTax WHERE EmpNo = @Emp AND Approve = 'Y' AND FromDt <= @Last AND (IFNULL(ToDt, '') = '' OR ToDt >= @First)",
                                                          "@Emp", strEmpNo, "@Last", strLast, "@First", strFirst).Tables(0)
        For Each drProf As DataRow In dtProf.Rows
            Dim dtFrom As DateTime = DateTime.Parse(drProf("FromDt"), CultureInfo.InvariantCulture)
            Dim intSince As Integer = (dtFirst.Year - dtFrom.Year) * 12 + dtFirst.Month - dtFrom.Month
            Dim intSpan As Integer = 12
            If FnText(drProf("ToDt")) <> "" Then
                Dim dtTo As DateTime = DateTime.Parse(drProf("ToDt"), CultureInfo.InvariantCulture)
                intSpan = (dtTo.Year - dtFrom.Year) * 12 + dtTo.Month - dtFrom.Month + 1
            End If
            Dim intEvery As Integer = Math.Max(1, CInt(Math.Floor(intSpan / Math.Max(1D, FnNum(drProf("NoOfInstal"))))))
            If intSince >= 0 AndAlso intSince Mod intEvery = 0 Then dicPay("ProfTAX") += FnNum(drProf("InstalAmount"))
        Next
    End Sub

    ''' <summary>
    ''' True for a flag "Y" (any case).
    ''' </summary>
    Private Shared Function FnFlag(ByVal objVal As Object) As Boolean
        Return String.Equals(Convert.ToString(objVal).Trim(), "Y", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A stored text; "" when it is NULL.
    ''' </summary>
    Private Shared Function FnText(ByVal objVal As Object) As String
        Return Convert.ToString(objVal)
    End Function

    ''' <summary>
    ''' A new row of its own table with the columns of arrSet (name, value pairs).
    ''' </summary>
    Private Shared Function FnNewRow(ByVal ParamArray arrSet() As Object) As DataRow
        Dim dtRow As New DataTable
        Dim drRow As DataRow = dtRow.Rows.Add()
        For i As Integer = 0 To arrSet.Length - 2 Step 2
            dtRow.Columns.Add(arrSet(i))
            drRow(arrSet(i)) = arrSet(i + 1)
        Next
        Return drRow
    End Function
End Class
End Namespace
