Imports TTDataAccess.FRW.TTDataAccess

''' <summary>
''' The checks of the ledger screens before they post: the operations a menu allows
''' (SAM_tMnuOprtn), and the business checks of the accounts of a grid.
''' </summary>
Public Class clsDALBusnValidation
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' "-1" when menu strMnuID allows operation strOprID (in every branch), else "0".
    ''' </summary>
    Public Function Fn_SAM_sCHKOperation(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strOprID As String) As String()
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tMnuOprtn WHERE MnuID = @Mnu AND OprID = @Opr", "@Mnu", strMnuID, "@Opr", strOprID)
        Return DAComCon.FuncResult(If(CLng(objCnt) > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' The business checks of the grid strBOXML (ITEMDET rows BrID, PrdID, AcctID, InsGrpID): "-1"
    ''' when they pass; else "0" with rows ERRORNO, CTRL, VALUE: V025 on AcctID for an account that is
    ''' not an approved share account (CUS_tShrAcctMst), V017 on AcctID for one that has another
    ''' instalment group waiting for approval.
    ''' </summary>
    Public Function Fn_SAM_sBusnsValdn(ByVal strUnqID As String, ByVal strBOXML As String, ByVal strMnuID As String, ByVal strBrID As String) As String()
        Dim dsErr As New DataSet
        Dim dtErr As DataTable = dsErr.Tables.Add("Table")
        For Each strCol As String In {"ERRORNO", "CTRL", "VALUE"}
            dtErr.Columns.Add(strCol, GetType(String))
        Next
        Dim dsGrid As DataSet = objTdll.FnXMLToDS(strBOXML)
        For Each drRow As DataRow In If(dsGrid.Tables.Count = 0, New DataRow() {}, dsGrid.Tables(0).Select())
            Dim strGrp As String = If(dsGrid.Tables(0).Columns.Contains("InsGrpID") AndAlso Not IsDBNull(drRow("InsGrpID")), CStr(drRow("InsGrpID")), "")
            Dim arrAcct() As Object = {"@Br", drRow("BrID"), "@Prd", drRow("PrdID"), "@Acct", drRow("AcctID"), "@Grp", strGrp}
            If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM CUS_tShrAcctMst WHERE BrID = @Br AND PrdID = @Prd AND AcctID = @Acct AND Approve = 'Y'", arrAcct)) = 0 Then
                dtErr.Rows.Add("V025", "AcctID", drRow("AcctID"))
            ElseIf CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tInstLdgr WHERE AcctBrID = @Br AND PrdID = @Prd AND AcctID = @Acct AND Approve = 'N' AND Reject = 'N' AND CAST(InsGrpID AS TEXT) <> @Grp", arrAcct)) > 0 Then
                dtErr.Rows.Add("V017", "AcctID", drRow("AcctID"))
            End If
        Next
        If dtErr.Rows.Count = 0 Then Return DAComCon.FuncResult("-1")
        Return DAComCon.FuncResult("0", objTdll.FnDSToXML(dsErr))
    End Function
End Class
