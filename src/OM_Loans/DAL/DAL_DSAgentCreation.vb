Imports TTDataAccess.FRW.TTDataAccess

Namespace Loans_DAL
''' <summary>
''' Direct selling agents in SAM_tDSAgentMst, one per branch and agent number. Approve holds the
''' record's state: "N" new and waiting for approval, "Y" approved (a change waits in the approval
''' queue alone). The save calls take the screen XML wrapped in MAINTAG and answer "-1" for done,
''' "0" for not.
''' </summary>
Public Class DAL_DSAgentCreation
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const TableName As String = "SAM_tDSAgentMst"
    Private Const KeyWhere As String = " WHERE BrID = @BrID AND AgentID = @AgentID"
    ''' <summary>
    ''' Screen column, then the table's column of the same value.
    ''' </summary>
    Private ReadOnly arrColMap(,) As String = {{"JoinDate", "Joindt"}, {"ExpiryDate", "ExpiryDt"}, {"resAddr1", "ResAdd1"}, {"resAddr2", "ResAdd2"}, {"resAddr3", "ResAdd3"},
                                               {"Residential1", "AddresProof"}, {"AddrProofID", "AddresProofID"}, {"Tdsapplic", "TDSAppicable"}, {"Gstapplic", "GSTApplicable"}}

    ''' <summary>
    ''' The screen's agent row out of the MAINTAG XML, its columns named as the table names them.
    ''' </summary>
    Private Function FnAgent(ByVal strXML As String) As DataRow
        Dim dtAgent As DataTable = objTdll.FnXMLTableToDS(strXML, TableName).Tables(0)
        For i As Integer = 0 To arrColMap.GetUpperBound(0)
            If dtAgent.Columns.Contains(arrColMap(i, 0)) Then dtAgent.Columns(arrColMap(i, 0)).ColumnName = arrColMap(i, 1)
        Next
        If Not dtAgent.Columns.Contains("Approve") Then dtAgent.Columns.Add("Approve", GetType(String))
        Return dtAgent.Rows(0)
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
    ''' The stored agent AgentID = strKeyID.
    ''' </summary>
    Public Function FnGetDSAField(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID, "SELECT * FROM " & TableName & " WHERE AgentID = @ID ORDER BY BrID", "@ID", strKeyID)))
    End Function

    ''' <summary>
    ''' The grid of the screen: the agent strKeyID in each branch that holds it.
    ''' </summary>
    Public Function FuncSelDSA_GRD(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID,
            "SELECT BrID, LBRID, AgentID, AgentName, Category, AgentStatus, Approve FROM " & TableName & " WHERE AgentID = @ID ORDER BY BrID", "@ID", strKeyID)))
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
    ''' "-1" when no agent has the screen's number in its branch nor, in any branch, its PAN;
    ''' else "0" with the branch that holds it as Msg.
    ''' </summary>
    Public Function FnSAM_sDSAChkExists(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drAgent As DataRow = FnAgent(strXML)
        Dim objBr As Object = objTxn.FuncExecScalar(strUnqID, "SELECT BrID FROM " & TableName & KeyWhere & " OR (PAN = @PAN AND PAN <> '') ORDER BY BrID LIMIT 1",
                                                    "@BrID", drAgent("BrID"), "@AgentID", drAgent("AgentID"), "@PAN", drAgent("PAN"))
        If objBr IsNot Nothing Then Return FnMsg(CStr(objBr))
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Stores a new agent as waiting for approval.
    ''' </summary>
    Public Function FnSAM_sInsDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drAgent As DataRow = FnAgent(strXML)
        drAgent("Approve") = "N"
        objTxn.FuncInsertRow(strUnqID, TableName, drAgent)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "A" writes the screen's values and marks the agent approved; "R" drops a new agent and
    ''' keeps an approved one as it was. "0" when the agent is not stored.
    ''' </summary>
    Public Function FnSAM_sUPDDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Dim drAgent As DataRow = FnAgent(strXML)
        Dim intRows As Integer
        If strOprtn = "A" Then
            drAgent("Approve") = "Y"
            intRows = objTxn.FuncUpdateRow(strUnqID, TableName, drAgent, "BrID,AgentID")
        Else
            intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere & " AND Approve = 'N'", "@BrID", drAgent("BrID"), "@AgentID", drAgent("AgentID")) +
                      CInt(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere, "@BrID", drAgent("BrID"), "@AgentID", drAgent("AgentID")))
        End If
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function
End Class
End Namespace
