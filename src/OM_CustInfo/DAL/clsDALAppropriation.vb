Imports TTDataAccess.FRW.TTDataAccess

Namespace DALAppropriation
''' <summary>
''' The dues of an account that a payment appropriates, by due type (OptnTypeID, one for each GL
''' head of the operation in SAM_tOprtnHead). The dues are the demands raised on the account in
''' SAM_tAcctDues; the approved ledger entries of the account under a due type (SAM_tInstLdgr) pay
''' them, oldest first. The answer is XML &lt;Apprptn&gt; with one ApprRec row a due type.
''' </summary>
Public Class clsDALAppropriation
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Shared ReadOnly ApprCols() As String = {"BrID", "PrdID", "AcctID", "OptnTypeID", "GLHeadName", "OptnAmt", "OverDueAmt", "CurrDueAmt", "PrevPendingAmt", "CurrPendingAmt", "PendAmt", "OSAmt"}

    Private Shared Function FnApprTable() As DataSet
        Dim dsOut As New DataSet("Apprptn")
        Dim dtOut As DataTable = dsOut.Tables.Add("ApprRec")
        For Each strCol As String In ApprCols
            dtOut.Columns.Add(strCol, GetType(String))
        Next
        Return dsOut
    End Function

    ''' <summary>
    ''' The dues of account strAcctID (branch strBrID, product strPrdID) for the heads of operation
    ''' strOprID: OverDueAmt those due before strFromDt, CurrDueAmt those due from strFromDt to
    ''' strToDt; the approved payments settle the overdue first: PrevPendingAmt and CurrPendingAmt are
    ''' what is left of each, PendAmt and OSAmt their sum, OptnAmt 0 (the amount the payment takes).
    ''' An operation without heads gives one row with the message code V031 in its only column.
    ''' </summary>
    Public Function FnGetODAmt(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strOprID As String,
                               ByVal strFromDt As String, ByVal strToDt As String, ByVal strOprtnType As String) As String
        Dim dtHeads As DataTable = objTxn.FuncGetDataSet(strUnqID, "SELECT h.GLHeadName, h.OptnTypeID," &
            " (SELECT COALESCE(SUM(DueAmt), 0) FROM SAM_tAcctDues d WHERE d.BrID = @Br AND d.PrdID = @Prd AND d.AcctID = @Acct AND d.OptnTypeID = h.OptnTypeID AND d.DueDt < @From) AS OverDue," &
            " (SELECT COALESCE(SUM(DueAmt), 0) FROM SAM_tAcctDues d WHERE d.BrID = @Br AND d.PrdID = @Prd AND d.AcctID = @Acct AND d.OptnTypeID = h.OptnTypeID AND d.DueDt BETWEEN @From AND @To) AS CurrDue," &
            " (SELECT COALESCE(SUM(TxnAmt), 0) FROM SAM_tInstLdgr l WHERE l.AcctBrID = @Br AND l.PrdID = @Prd AND l.AcctID = @Acct AND l.OptnTypeID = h.OptnTypeID AND l.Approve = 'Y') AS Paid" &
            " FROM SAM_tOprtnHead h WHERE h.OprID = @Opr ORDER BY h.SlNo",
            "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID, "@Opr", strOprID,
            "@From", clsInstLdgrPosting.FnDate(strFromDt), "@To", clsInstLdgrPosting.FnDate(strToDt)).Tables(0)
        If dtHeads.Rows.Count = 0 Then
            Dim dsMsg As New DataSet("Apprptn")
            dsMsg.Tables.Add("ApprRec").Columns.Add("Msg", GetType(String))
            dsMsg.Tables(0).Rows.Add("V031")
            Return objTdll.FnXMLInEltFrmt(dsMsg)
        End If
        Dim dsOut As DataSet = FnApprTable()
        For Each drHead As DataRow In dtHeads.Rows
            Dim dblOver As Double = clsInstLdgrPosting.FnAmt(drHead("OverDue")), dblCurr As Double = clsInstLdgrPosting.FnAmt(drHead("CurrDue"))
            Dim dblPaid As Double = clsInstLdgrPosting.FnAmt(drHead("Paid"))
            Dim dblPrev As Double = Math.Max(0, dblOver - dblPaid)
            Dim dblCurrPend As Double = Math.Max(0, dblCurr - Math.Max(0, dblPaid - dblOver))
            dsOut.Tables(0).Rows.Add(strBrID, strPrdID, strAcctID, drHead("OptnTypeID"), drHead("GLHeadName"), "0", dblOver, dblCurr, dblPrev, dblCurrPend, dblPrev + dblCurrPend, dblPrev + dblCurrPend)
        Next
        Return objTdll.FnXMLInEltFrmt(dsOut)
    End Function

    ''' <summary>
    ''' What the group intInsGrp of day strBusnDt took of product strPrdID, for its view: one row an
    ''' account and due type, OptnAmt the amount of its entries, the due columns 0.
    ''' </summary>
    Public Function Fn_SAM_sGetODAmt_View(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strBusnDt As String, ByVal intInsGrp As Integer) As String
        Dim dsOut As DataSet = FnApprTable()
        For Each drEnt As DataRow In objTxn.FuncGetDataSet(strUnqID, "SELECT AcctBrID, PrdID, AcctID, OptnTypeID, GLHeadName, SUM(TxnAmt) AS Amt FROM SAM_tInstLdgr" &
                                                            " WHERE PrdID = @Prd AND BusnDt = @Dt AND InsGrpID = @Grp GROUP BY AcctBrID, PrdID, AcctID, OptnTypeID, GLHeadName",
                                                            "@Prd", strPrdID, "@Dt", clsInstLdgrPosting.FnDate(strBusnDt), "@Grp", intInsGrp).Tables(0).Rows
            dsOut.Tables(0).Rows.Add(drEnt("AcctBrID"), drEnt("PrdID"), drEnt("AcctID"), drEnt("OptnTypeID"), drEnt("GLHeadName"), drEnt("Amt"), "0", "0", "0", "0", "0", "0")
        Next
        Return objTdll.FnXMLInEltFrmt(dsOut)
    End Function
End Class
End Namespace
