Imports TTDataAccess.FRW.TTDataAccess

Namespace Loans_DAL
''' <summary>
''' Service-tax and GST agents in SAM_tSerTaxMst, one per branch and agent number, and the GST rates
''' of each branch in SAM_tGSTRate. Approve holds the agent's state: "N" new and waiting for
''' approval, "Y" approved; a change waits in the approval queue alone. The screen's ELIGOV and
''' ELIPERC are stored as STEligiblePercentagetoGov and STEligiblePercentage. The save calls take
''' the screen XML wrapped in MAINTAG and answer "-1" for done, "0" for not.
''' </summary>
Public Class DAL_Servtax_mst_Add
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const TableName As String = "SAM_tSerTaxMst"
    Private Const ScreenTable As String = "SAM_tDSAgentMst"
    Private Const KeyWhere As String = " WHERE BrID = @BrID AND AgentID = @AgentID"

    ''' <summary>
    ''' The screen's agent row out of the MAINTAG XML, with the table's names for the two
    ''' percentages, and a column for the state.
    ''' </summary>
    Private Function FnAgent(ByVal strXML As String) As DataRow
        Dim drAgent As DataRow = objTdll.FnXMLTableToDS(strXML, ScreenTable).Tables(0).Rows(0)
        drAgent.Table.Columns.Add("STEligiblePercentagetoGov", GetType(String))
        drAgent.Table.Columns.Add("STEligiblePercentage", GetType(String))
        If Not drAgent.Table.Columns.Contains("Approve") Then drAgent.Table.Columns.Add("Approve", GetType(String))
        drAgent("STEligiblePercentagetoGov") = drAgent("ELIGOV")
        drAgent("STEligiblePercentage") = drAgent("ELIPERC")
        Return drAgent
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
    ''' The number of stored agents under the key of drAgent, in state strState when one is given.
    ''' </summary>
    Private Function FnKeyCount(ByVal strUnqID As String, ByVal drAgent As DataRow, Optional ByVal strState As String = "") As Long
        Return CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere & " AND (@State = '' OR Approve = @State)",
                                          "@BrID", drAgent("BrID"), "@AgentID", drAgent("AgentID"), "@State", strState))
    End Function

    ''' <summary>
    ''' The GST rates (CGST, SGST, UGST, IGST) of branch strBrID; no rows when it has none.
    ''' </summary>
    Public Function FnGetGSTRate(ByVal strUnqID As String, ByVal strBrID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID, "SELECT CGST, SGST, UGST, IGST FROM SAM_tGSTRate WHERE BrID = @BrID", "@BrID", strBrID)))
    End Function

    ''' <summary>
    ''' The stored agent numbered strAgentID (the first branch's, where several branches have one).
    ''' </summary>
    Public Function FnGetDSAField(ByVal strUnqID As String, ByVal strAgentID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID, "SELECT * FROM " & TableName & " WHERE AgentID = @ID ORDER BY BrID", "@ID", strAgentID)))
    End Function

    ''' <summary>
    ''' The grid of the screen: the agents numbered strAgentID, one a branch.
    ''' </summary>
    Public Function FuncSelDSA_GRD(ByVal strUnqID As String, ByVal strAgentID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID,
            "SELECT BrID, AgentID, AgentName, GSTNo, AgentStatus, Approve FROM " & TableName & " WHERE AgentID = @ID ORDER BY BrID", "@ID", strAgentID)))
    End Function

    ''' <summary>
    ''' "-1" when the agent's branch is in the branch master.
    ''' </summary>
    Public Function FnSAM_sChkBrid(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tBrMst WHERE BrID = @BrID", "@BrID", FnAgent(strXML)("BrID"))
        If CLng(objCnt) = 0 Then Return FnMsg("Branch not found")
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Stores a new agent as waiting for approval; "0" with a Msg when the branch has an agent of
    ''' that number.
    ''' </summary>
    Public Function FnSAM_sSerTaxMstInsert(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drAgent As DataRow = FnAgent(strXML)
        If FnKeyCount(strUnqID, drAgent) > 0 Then Return FnMsg("Agent already exists in the branch")
        drAgent("Approve") = "N"
        objTxn.FuncInsertRow(strUnqID, TableName, drAgent)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Applies a new agent (menu Servmst): "A" writes the screen's values and marks the agent
    ''' approved; "R" drops the new agent. "0" when there is nothing to apply.
    ''' </summary>
    Public Function FnSAM_sApprSerMst(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Dim drAgent As DataRow = FnAgent(strXML)
        Dim intRows As Integer
        If strOprtn = "A" Then
            drAgent("Approve") = "Y"
            intRows = objTxn.FuncUpdateRow(strUnqID, TableName, drAgent, "BrID,AgentID")
        Else
            intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere & " AND Approve = 'N'", "@BrID", drAgent("BrID"), "@AgentID", drAgent("AgentID"))
        End If
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' Applies a change made on the modify menu strMnuID to an approved agent: "A" writes the
    ''' screen's values; "R" keeps the agent as it was. "0" when the agent is not approved.
    ''' </summary>
    Public Function FnSAM_sApprSerMstMOD(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strMnuID As String) As String()
        Dim drAgent As DataRow = FnAgent(strXML)
        If FnKeyCount(strUnqID, drAgent, "Y") = 0 Then Return DAComCon.FuncResult("0")
        If strOprtn = "A" Then
            drAgent("Approve") = "Y"
            objTxn.FuncUpdateRow(strUnqID, TableName, drAgent, "BrID,AgentID")
        End If
        Return DAComCon.FuncResult("-1")
    End Function
End Class
End Namespace
