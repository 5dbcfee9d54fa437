Imports System.Globalization
Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The reconciliation of issued drafts (OM_DDReconciliation): the approved drafts of
''' SAM_tMultiTransactions, found by date, the bank they are payable at and number, and marked paid
''' (RecnStatus "Y" on RecnDt). Calls answer "-1" with the drafts as DataSet XML, or "0".
''' </summary>
Public Class DAL_DDReconciliation
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const DraftSelect As String = "SELECT BrID, BusnDt, InsgrpID, SlNo, InstNo, InstDate, Favouring, PayableAt, Amount, COALESCE(RecnStatus, 'N') AS RecnStatus, COALESCE(RecnDt, '') AS RecnDt" &
                                         " FROM SAM_tMultiTransactions WHERE Approve = 'Y' AND BrID = @Br AND (@Bank = '' OR PayableAt = @Bank)"

    Public Property ScrXmlSchema As String

    Private Function FnDrafts(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As String()
        Return objTxn.FuncGetResult(strUnqID, strSQL & " ORDER BY InstDate, InstNo", "-1", "0", arrParam)
    End Function

    ''' <summary>
    ''' The drafts of branch strBrID dated strLodgeDt that are not yet paid, payable at strBnkID (any
    ''' when blank); the clearing and block types are passed by the screen and not kept with a draft.
    ''' </summary>
    Public Function FnBRS_sSelInstDetails(ByVal strUnqID As String, ByVal strBrID As String, ByVal strLodgeDt As String, ByVal strClrType As String, ByVal strBlckType As String, ByVal strBnkID As String) As String()
        Return FnDrafts(strUnqID, DraftSelect & " AND InstDate = @Dt AND COALESCE(RecnStatus, 'N') <> 'Y'", "@Br", strBrID, "@Bank", If(strBnkID, ""), "@Dt", clsInstLdgrPosting.FnDate(strLodgeDt))
    End Function

    ''' <summary>
    ''' The drafts of branch strBrID dated strFromDt to strToDt, payable at strBankCode and numbered
    ''' strInstNum (any when blank).
    ''' </summary>
    Public Function FnFetchInstDet(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFromDt As String, ByVal strToDt As String, ByVal strBankCode As String, ByVal strInstNum As String) As String()
        Return FnDrafts(strUnqID, DraftSelect & " AND InstDate BETWEEN @From AND @To AND (@No = '' OR InstNo = @No)", "@Br", strBrID, "@Bank", If(strBankCode, ""),
                        "@From", clsInstLdgrPosting.FnDate(strFromDt), "@To", clsInstLdgrPosting.FnDate(strToDt), "@No", If(strInstNum, ""))
    End Function

    ''' <summary>
    ''' Marks paid the drafts of the grid (the screen XML's TBLCONTROLDEF/DataGrid1, or the grid XML
    ''' itself; rows BrID, BusnDt, InsgrpID, SlNo and RecnDt, the day it was paid) whose RecnDt is
    ''' given: "-1"; "0", marking none, when a RecnDt is not within six months of its draft's date.
    ''' </summary>
    Public Function FnREM_sUpdateInstDetails(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim dsGrid As DataSet = objTdll.FnXMLTableToDS(strXML, "TBLCONTROLDEF")
        If dsGrid.Tables(0).Rows.Count > 0 AndAlso dsGrid.Tables(0).Columns.Contains("DataGrid1") Then
            dsGrid = objTdll.FnXMLToDS(Convert.ToString(dsGrid.Tables(0).Rows(0)("DataGrid1")))
        Else
            dsGrid = objTdll.FnXMLToDS(strXML)
        End If
        If dsGrid.Tables.Count = 0 OrElse Not dsGrid.Tables(0).Columns.Contains("RecnDt") Then Return DAComCon.FuncResult("-1")
        Dim lstPaid As New List(Of Object())
        For Each drRow As DataRow In dsGrid.Tables(0).Rows
            If IsDBNull(drRow("RecnDt")) OrElse CStr(drRow("RecnDt")) = "" Then Continue For
            Dim arrKey() As Object = {"@Br", drRow("BrID"), "@Dt", drRow("BusnDt"), "@Grp", drRow("InsgrpID"), "@Sl", drRow("SlNo"), "@Paid", clsInstLdgrPosting.FnDate(drRow("RecnDt"))}
            Dim objInst As Object = objTxn.FuncExecScalar(strUnqID, "SELECT InstDate FROM SAM_tMultiTransactions WHERE BrID = @Br AND BusnDt = @Dt AND InsgrpID = @Grp AND SlNo = @Sl AND Approve = 'Y'", arrKey)
            Dim dtInst, dtPaid As Date
            If objInst Is Nothing OrElse Not Date.TryParseExact(clsInstLdgrPosting.FnDate(CStr(objInst)), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, dtInst) _
               OrElse Not Date.TryParseExact(CStr(arrKey(9)), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, dtPaid) _
               OrElse dtPaid < dtInst OrElse dtPaid > dtInst.AddMonths(6) Then Return DAComCon.FuncResult("0")
            lstPaid.Add(arrKey)
        Next
        For Each arrKey() As Object In lstPaid
            objTxn.FuncExecNonQuery(strUnqID, "UPDATE SAM_tMultiTransactions SET RecnStatus = 'Y', RecnDt = @Paid WHERE BrID = @Br AND BusnDt = @Dt AND InsgrpID = @Grp AND SlNo = @Sl", arrKey)
        Next
        Return DAComCon.FuncResult("-1")
    End Function
End Class
End Namespace
