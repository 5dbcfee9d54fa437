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
    Inherits DAL_LoanMstBase

    Public Sub New()
        MyBase.New("SAM_tSerTaxMst", "SAM_tDSAgentMst", "BrID,AgentID", "Approve", strSeqPurpose:="STXTDS")
    End Sub

    ''' <summary>
    ''' The screen's agent row, with the table's names for the two percentages.
    ''' </summary>
    Protected Overrides Function FnRow(ByVal strXML As String) As DataRow
        Dim drAgent As DataRow = MyBase.FnRow(strXML)
        drAgent.Table.Columns.Add("STEligiblePercentagetoGov", GetType(String))
        drAgent.Table.Columns.Add("STEligiblePercentage", GetType(String))
        drAgent("STEligiblePercentagetoGov") = drAgent("ELIGOV")
        drAgent("STEligiblePercentage") = drAgent("ELIPERC")
        Return drAgent
    End Function

    ''' <summary>
    ''' The GST rates (CGST, SGST, UGST, IGST) of branch strBrID; no rows when it has none.
    ''' </summary>
    Public Function FnGetGSTRate(ByVal strUnqID As String, ByVal strBrID As String) As String()
        Return FnDSAnswer(strUnqID, "SELECT CGST, SGST, UGST, IGST FROM SAM_tGSTRate WHERE BrID = @BrID", "@BrID", strBrID)
    End Function

    ''' <summary>
    ''' The stored agent numbered strAgentID in the request's branch.
    ''' </summary>
    Public Function FnGetDSAField(ByVal strUnqID As String, ByVal strAgentID As String) As String()
        Return FnDSAnswer(strUnqID, "SELECT * FROM " & TableName & " WHERE AgentID = @ID AND BrID = @Br", "@ID", strAgentID, "@Br", FnRequestBrID())
    End Function

    ''' <summary>
    ''' The grid of the screen: the same agent, as a row.
    ''' </summary>
    Public Function FuncSelDSA_GRD(ByVal strUnqID As String, ByVal strAgentID As String) As String()
        Return FnDSAnswer(strUnqID,
            "SELECT BrID, AgentID, AgentName, GSTNo, AgentStatus, Approve FROM " & TableName & " WHERE AgentID = @ID AND BrID = @Br", "@ID", strAgentID, "@Br", FnRequestBrID())
    End Function

    ''' <summary>
    ''' Stores a new agent as waiting for approval; "0" with a Msg when the branch has an agent of
    ''' that number.
    ''' </summary>
    Public Function FnSAM_sSerTaxMstInsert(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drAgent As DataRow = FnRow(strXML)
        If FnKeyCount(strUnqID, drAgent) > 0 Then Return FnMsg("Agent already exists in the branch")
        Return FnInsertNew(strUnqID, drAgent)
    End Function

    ''' <summary>
    ''' Applies a new agent (menu Servmst): "A" writes the screen's values and marks the agent
    ''' approved; "R" drops the new agent. "0" when there is nothing to apply.
    ''' </summary>
    Public Function FnSAM_sApprSerMst(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Return FnApprReject(strUnqID, strXML, strOprtn)
    End Function

    ''' <summary>
    ''' On the new agent's menu a reject counts only the agent it drops.
    ''' </summary>
    Protected Overrides Function FnRejectKept(ByVal strUnqID As String, ByVal drRow As DataRow) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Applies a change made on the modify menu strMnuID to an approved agent: "A" writes the
    ''' screen's values; "R" keeps the agent as it was. "0" when the agent is not approved.
    ''' </summary>
    Public Function FnSAM_sApprSerMstMOD(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strMnuID As String) As String()
        Dim drAgent As DataRow = FnRow(strXML)
        If FnKeyCount(strUnqID, drAgent, "Y") = 0 Then Return DAComCon.FuncResult("0")
        If strOprtn = "A" Then FnApprove(strUnqID, drAgent)
        Return DAComCon.FuncResult("-1")
    End Function
End Class
End Namespace
