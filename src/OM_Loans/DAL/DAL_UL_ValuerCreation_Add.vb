Imports TTDataAccess.FRW.TTDataAccess

Namespace Loans_DAL
''' <summary>
''' Valuers in Lon_tValuerMst, one per branch and number. The screen names its table
''' SAM_tDSAgentMst after the agent screen it was made from; valuers are kept apart from the agents,
''' whose numbers run on other sequences. Approve holds the record's state: "N" new and waiting for
''' approval, "Y" approved (a change waits in the approval queue alone). The save calls take the
''' screen XML wrapped in MAINTAG and answer "-1" for done, "0" for not.
''' </summary>
Public Class DAL_UL_ValuerCreation_Add
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const TableName As String = "Lon_tValuerMst"
    Private Const ScrTable As String = "SAM_tDSAgentMst"
    Private Const KeyWhere As String = " WHERE BrID = @BrID AND AgentID = @AgentID"

    ''' <summary>
    ''' The screen's valuer row out of the MAINTAG XML, its columns named as the table names them.
    ''' </summary>
    Private Function FnValuer(ByVal strXML As String) As DataRow
        Dim dtValuer As DataTable = objTdll.FnXMLTableToDS(strXML, ScrTable).Tables(0)
        If dtValuer.Columns.Contains("JoinDate") Then dtValuer.Columns("JoinDate").ColumnName = "Joindt"
        If dtValuer.Columns.Contains("ExpiryDate") Then dtValuer.Columns("ExpiryDate").ColumnName = "ExpiryDt"
        If Not dtValuer.Columns.Contains("Approve") Then dtValuer.Columns.Add("Approve", GetType(String))
        Return dtValuer.Rows(0)
    End Function

    ''' <summary>
    ''' A Msg table, as the screen reads a refusal.
    ''' </summary>
    Private Function FnMsg(ByVal strMsg As String) As String()
        Dim dsMsg As New DataSet
        dsMsg.Tables.Add("Table").Columns.Add("Msg", GetType(String))
        dsMsg.Tables(0).Rows.Add(strMsg)
        Return DAComCon.FuncResult("0", objTdll.FnDSToXML(dsMsg))
    End Function

    ''' <summary>
    ''' The stored valuer AgentID = strKeyID.
    ''' </summary>
    Public Function FnGetDSAField(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID, "SELECT * FROM " & TableName & " WHERE AgentID = @ID ORDER BY BrID", "@ID", strKeyID)))
    End Function

    ''' <summary>
    ''' The grid of the screen: the valuer strKeyID in each branch that holds it.
    ''' </summary>
    Public Function FuncSelDSA_GRD(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID,
            "SELECT BrID, AgentID, AgentName, AgentStatus, Approve FROM " & TableName & " WHERE AgentID = @ID ORDER BY BrID", "@ID", strKeyID)))
    End Function

    ''' <summary>
    ''' "-1" when the valuer's branch is in the branch master.
    ''' </summary>
    Public Function FnSAM_sChkBrid(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tBrMst WHERE BrID = @BrID", "@BrID", FnValuer(strXML)("BrID"))
        If CLng(objCnt) = 0 Then Return FnMsg("Branch not found")
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "-1" when no valuer has the screen's number in its branch nor, in any branch, its PAN;
    ''' else "0" with the branch that holds it as Msg.
    ''' </summary>
    Public Function FnSAM_sDSAChkExists(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drValuer As DataRow = FnValuer(strXML)
        Dim objBr As Object = objTxn.FuncExecScalar(strUnqID, "SELECT BrID FROM " & TableName & KeyWhere & " OR (PAN = @PAN AND PAN <> '') ORDER BY BrID LIMIT 1",
                                                    "@BrID", drValuer("BrID"), "@AgentID", drValuer("AgentID"), "@PAN", drValuer("PAN"))
        If objBr IsNot Nothing Then Return FnMsg(CStr(objBr))
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Stores a new valuer as waiting for approval.
    ''' </summary>
    Public Function FnSAM_sInsDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drValuer As DataRow = FnValuer(strXML)
        drValuer("Approve") = "N"
        objTxn.FuncInsertRow(strUnqID, TableName, drValuer)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "A" writes the screen's values and marks the valuer approved; "R" drops a new valuer and
    ''' keeps an approved one as it was. "0" when the valuer is not stored.
    ''' </summary>
    Public Function FnSAM_sUPDDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Dim drValuer As DataRow = FnValuer(strXML)
        Dim intRows As Integer
        If strOprtn = "A" Then
            drValuer("Approve") = "Y"
            intRows = objTxn.FuncUpdateRow(strUnqID, TableName, drValuer, "BrID,AgentID")
        Else
            intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere & " AND Approve = 'N'", "@BrID", drValuer("BrID"), "@AgentID", drValuer("AgentID")) +
                      CInt(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere, "@BrID", drValuer("BrID"), "@AgentID", drValuer("AgentID")))
        End If
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function
End Class
End Namespace
