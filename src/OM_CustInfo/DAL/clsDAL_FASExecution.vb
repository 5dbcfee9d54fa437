Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The month's pay of a branch posted to the accounts (OM_FASExecution), once: for each monthly and
''' supplementary bill of the month (PAY_tSalary, PAY_tSuplBill) a journal entry in FAS_tJournal
''' (PrdID SALARY or SUPPLEMENTARY): TotEar debited to the pay expense (Purpose PAYEXPENSE, account
''' EmpNo), NetPay credited to the employee's salary account (Purpose NETPAY, SAM_tEmpMaster.SBNO) and
''' TotDedu to the recoveries (Purpose RECOVERY, account EmpNo); and the bills put on the pay bill
''' PAY_tPayBill, paid to the salary accounts.
''' </summary>
Public Class clsDAL_FASExecution
    Inherits clsDAL_PaySheet
    Private Const BillWhere As String = " WHERE s.BranchID = @Br AND s.Year = CAST(@Yr AS INTEGER) AND s.Month = CAST(@Mon AS INTEGER)"

    ''' <summary>
    ''' The bills of the month and branch: of PAY_tSalary (PrdID SALARY) and PAY_tSuplBill (SUPPLEMENTARY),
    ''' or of one of them for strPostType "1" / "2", with the employee's SBNO.
    ''' </summary>
    Private Function FnBills(ByVal strUnqID As String, ByVal strBrID As String, ByVal strYear As String, ByVal strMonth As String, Optional ByVal strPostType As String = "", Optional ByVal strWhere As String = "") As DataTable
        Dim lstSel As New List(Of String)
        If strPostType <> "2" Then lstSel.Add("SELECT 'SALARY' AS PrdID, 'PAY_tSalary' AS BillTable, s.*, IFNULL(e.SBNO, '') AS SBNO FROM PAY_tSalary s LEFT JOIN SAM_tEmpMaster e ON e.EmpNo = s.EmpNo")
        If strPostType <> "1" Then lstSel.Add("SELECT 'SUPPLEMENTARY' AS PrdID, 'PAY_tSuplBill' AS BillTable, s.*, IFNULL(e.SBNO, '') AS SBNO FROM PAY_tSuplBill s LEFT JOIN SAM_tEmpMaster e ON e.EmpNo = s.EmpNo")
        Dim strSQL As String = String.Join(" UNION ALL ", lstSel.Select(Function(q) q & BillWhere & strWhere))
        Return objTxn.FuncGetDataSet(strUnqID, strSQL & " ORDER BY 1, EmpNo", "@Br", strBrID, "@Yr", strYear, "@Mon", strMonth).Tables(0)
    End Function

    ''' <summary>
    ''' Posts branch strBrID's pay of month strMonth of intYear to the accounts as of strAsonDate by
    ''' strUsrID (file and post type strFileType, strPostType recorded with it) and marks the month posted:
    ''' "-1"; "0" when it is posted already or the branch has no pay that month.
    ''' </summary>
    Public Function FnExecFASPosting(ByVal strMonth As String, ByVal intYear As Integer, ByVal strBrID As String, ByVal strFileType As String, ByVal strPostType As String,
                                     ByVal strAsonDate As String, ByVal strUsrID As String, ByVal strUnqID As String) As String()
        If FnPosted(strUnqID, strBrID, intYear, strMonth) = "Y" Then Return DAComCon.FuncResult("0")
        Dim dtBill As DataTable = FnBills(strUnqID, strBrID, intYear, strMonth)
        If dtBill.Rows.Count = 0 Then Return DAComCon.FuncResult("0")
        For Each drBill As DataRow In dtBill.Rows
            For Each arrEntry() As String In {New String() {"D", "PAYEXPENSE", drBill("EmpNo"), "TotEar"}, New String() {"C", "NETPAY", drBill("SBNO"), "NetPay"}, New String() {"C", "RECOVERY", drBill("EmpNo"), "TotDedu"}}
                If FnNum(drBill(arrEntry(3))) = 0 Then Continue For
                objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO FAS_tJournal (BrID, TxnDate, PrdID, AcctID, DrCr, Amount, Purpose, Narration, CrtdBy) VALUES (@Br, @Dt, @Prd, @Acct, @DrCr, @Amt, @Pur, @Narr, @Usr)",
                                        "@Br", strBrID, "@Dt", strAsonDate, "@Prd", drBill("PrdID"), "@Acct", arrEntry(2), "@DrCr", arrEntry(0), "@Amt", drBill(arrEntry(3)), "@Pur", arrEntry(1),
                                        "@Narr", "Pay of " & strMonth & "/" & intYear & " of " & drBill("EmpNo"), "@Usr", strUsrID)
            Next
        Next
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO PAY_tFASPost (BranchID, Year, Month, FileType, PostType, AsonDate, PostedBy) VALUES (@Br, @Yr, CAST(@Mon AS INTEGER), @File, @Post, @Ason, @Usr)",
                                "@Br", strBrID, "@Yr", intYear, "@Mon", strMonth, "@File", strFileType, "@Post", strPostType, "@Ason", strAsonDate, "@Usr", strUsrID)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Puts branch strBrID's bills of month strMonth of strYear not put there yet (strPostType "1" the
    ''' monthly bills, "2" the supplementary, else both) on the pay bill as of strAsonDate by strUsrID: a
    ''' PAY_tPayBill row each (Purpose its PrdID, NetPay to the salary account SBNO), marked BillPosted.
    ''' "-1"; "0" when none waits.
    ''' </summary>
    Public Function FnPayBillPost(ByVal strUnqID As String, ByVal strBrID As String, ByVal strMonth As String, ByVal strYear As String, ByVal strPostType As String,
                                  ByVal strAsonDate As String, ByVal strUsrID As String) As String()
        Dim dtBill As DataTable = FnBills(strUnqID, strBrID, strYear, strMonth, strPostType, " AND IFNULL(s.BillPosted, 'N') <> 'Y'")
        For Each drBill As DataRow In dtBill.Rows
            objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO PAY_tPayBill (BranchID, EmpNo, Year, Month, AsonDate, Purpose, Amount, SBNO, PostedBy) VALUES (@Br, @Emp, @Yr, @Mon, @Ason, @Pur, @Amt, @SB, @Usr)",
                                    "@Br", strBrID, "@Emp", drBill("EmpNo"), "@Yr", drBill("Year"), "@Mon", drBill("Month"), "@Ason", strAsonDate, "@Pur", drBill("PrdID"), "@Amt", drBill("NetPay"),
                                    "@SB", drBill("SBNO"), "@Usr", strUsrID)
            objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & drBill("BillTable") & " SET BillPosted = 'Y'" & SheetWhere, "@Emp", drBill("EmpNo"), "@Yr", drBill("Year"), "@Mon", drBill("Month"))
        Next
        Return FnDone(dtBill.Rows.Count)
    End Function

    ''' <summary>
    ''' Whether branch strBrID's bills of month strMonth of strYear (strPostType as FnPayBillPost; strDate
    ''' is not read) can be paid: "-1" with their employees and salary accounts (EmpNo, SBNO); "0" with
    ''' those that have no salary account.
    ''' </summary>
    Public Function FnChkAcctID(ByVal strUnqID As String, ByVal strMonth As String, ByVal strYear As String, ByVal strBrID As String, ByVal strPostType As String, ByVal strDate As String) As String()
        Dim dtBill As DataTable = FnBills(strUnqID, strBrID, strYear, strMonth, strPostType)
        Dim dsOut As New DataSet
        Dim dtOut As DataTable = dsOut.Tables.Add("Table")
        dtOut.Columns.Add("EmpNo")
        dtOut.Columns.Add("SBNO")
        Dim blnMissing As Boolean = dtBill.Select("SBNO = ''").Length > 0
        For Each drBill As DataRow In dtBill.Rows
            If Not blnMissing OrElse drBill("SBNO") = "" Then dtOut.Rows.Add(drBill("EmpNo"), drBill("SBNO"))
        Next
        Return DAComCon.FuncResult(If(blnMissing, "0", "-1"), objTdll.FnDSToXML(dsOut))
    End Function
End Class
End Namespace
