Namespace Loans_DAL
''' <summary>
''' Direct selling agents in SAM_tDSAgentMst, one per branch, category and agent number (each
''' category of a branch is numbered by its own sequence, named by the category). Approve holds the
''' record's state: "N" new and waiting for approval, "Y" approved (a change waits in the approval
''' queue alone). The save calls take the screen XML wrapped in MAINTAG and answer "-1" for done,
''' "0" for not.
''' </summary>
Public Class DAL_DSAgentCreation
    Inherits DAL_LoanMstBase

    Public Sub New()
        MyBase.New("SAM_tDSAgentMst", "SAM_tDSAgentMst", "BrID,Category,AgentID", "Approve",
                   {{"JoinDate", "Joindt"}, {"ExpiryDate", "ExpiryDt"}, {"resAddr1", "ResAdd1"}, {"resAddr2", "ResAdd2"}, {"resAddr3", "ResAdd3"},
                    {"Residential1", "AddresProof"}, {"AddrProofID", "AddresProofID"}, {"Tdsapplic", "TDSAppicable"}, {"Gstapplic", "GSTApplicable"}})
    End Sub

    ''' <summary>
    ''' The numbers are per category: the new agent's sequence is its Category's.
    ''' </summary>
    Protected Overrides Function FnSeqPurpose(ByVal drRow As DataRow) As String
        Return drRow("Category")
    End Function

    ''' <summary>
    ''' The stored agent AgentID = strKeyID of the request's branch and category (of any category
    ''' when the request names none).
    ''' </summary>
    Public Function FnGetDSAField(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return FnDSAnswer(strUnqID, "SELECT * FROM " & TableName & AgentWhere, "@ID", strKeyID, "@Br", FnRequestBrID(), "@Cat", FnRequestCategory())
    End Function

    ''' <summary>
    ''' The grid of the screen: the same agent, as a row.
    ''' </summary>
    Public Function FuncSelDSA_GRD(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return FnDSAnswer(strUnqID, "SELECT BrID, LBRID, AgentID, AgentName, Category, AgentStatus, Approve FROM " & TableName & AgentWhere,
                          "@ID", strKeyID, "@Br", FnRequestBrID(), "@Cat", FnRequestCategory())
    End Function

    ''' <summary>
    ''' The agent @ID of branch @Br and category @Cat (any category when @Cat is "").
    ''' </summary>
    Private Const AgentWhere As String = " WHERE AgentID = @ID AND BrID = @Br AND (@Cat = '' OR Category = @Cat) ORDER BY Category"

    ''' <summary>
    ''' The Category of the request's agent, "" when it names none.
    ''' </summary>
    Private Function FnRequestCategory() As String
        Return WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnRequestValue("SAM_tDSAgentMst", "Category")
    End Function

    ''' <summary>
    ''' "-1" when no agent has the screen's number in its branch nor, in any branch, its PAN;
    ''' else "0" with the branch that holds it as Msg.
    ''' </summary>
    Public Function FnSAM_sDSAChkExists(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnChkExists(strUnqID, strXML, "PAN", "(PAN = @PAN AND PAN <> '')")
    End Function

    ''' <summary>
    ''' Stores a new agent as waiting for approval.
    ''' </summary>
    Public Function FnSAM_sInsDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnInsertNew(strUnqID, FnRow(strXML))
    End Function

    ''' <summary>
    ''' "A" writes the screen's values and marks the agent approved; "R" drops a new agent and
    ''' keeps an approved one as it was. "0" when the agent is not stored.
    ''' </summary>
    Public Function FnSAM_sUPDDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Return FnApprReject(strUnqID, strXML, strOprtn)
    End Function
End Class
End Namespace
