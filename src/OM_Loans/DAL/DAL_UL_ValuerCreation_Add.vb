Namespace Loans_DAL
''' <summary>
''' Valuers in Lon_tValuerMst, one per branch and number. The screen names its table
''' SAM_tDSAgentMst after the agent screen it was made from; valuers are kept apart from the agents,
''' whose numbers run on other sequences. Approve holds the record's state: "N" new and waiting for
''' approval, "Y" approved (a change waits in the approval queue alone). The save calls take the
''' screen XML wrapped in MAINTAG and answer "-1" for done, "0" for not.
''' </summary>
Public Class DAL_UL_ValuerCreation_Add
    Inherits DAL_LoanMstBase

    Public Sub New()
        MyBase.New("Lon_tValuerMst", "SAM_tDSAgentMst", "BrID,AgentID", "Approve", {{"JoinDate", "Joindt"}, {"ExpiryDate", "ExpiryDt"}}, strSeqPurpose:="AGNTID")
    End Sub

    ''' <summary>
    ''' The stored valuer AgentID = strKeyID of the request's branch.
    ''' </summary>
    Public Function FnGetDSAField(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return FnDSAnswer(strUnqID, "SELECT * FROM " & TableName & " WHERE AgentID = @ID AND BrID = @Br", "@ID", strKeyID, "@Br", FnRequestBrID())
    End Function

    ''' <summary>
    ''' The grid of the screen: the same valuer, as a row.
    ''' </summary>
    Public Function FuncSelDSA_GRD(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return FnDSAnswer(strUnqID,
            "SELECT BrID, AgentID, AgentName, AgentStatus, Approve FROM " & TableName & " WHERE AgentID = @ID AND BrID = @Br", "@ID", strKeyID, "@Br", FnRequestBrID())
    End Function

    ''' <summary>
    ''' "-1" when no valuer has the screen's number in its branch nor, in any branch, its PAN;
    ''' else "0" with the branch that holds it as Msg.
    ''' </summary>
    Public Function FnSAM_sDSAChkExists(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnChkExists(strUnqID, strXML, "PAN", "(PAN = @PAN AND PAN <> '')")
    End Function

    ''' <summary>
    ''' Stores a new valuer as waiting for approval.
    ''' </summary>
    Public Function FnSAM_sInsDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnInsertNew(strUnqID, FnRow(strXML))
    End Function

    ''' <summary>
    ''' "A" writes the screen's values and marks the valuer approved; "R" drops a new valuer and
    ''' keeps an approved one as it was. "0" when the valuer is not stored.
    ''' </summary>
    Public Function FnSAM_sUPDDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Return FnApprReject(strUnqID, strXML, strOprtn)
    End Function
End Class
End Namespace
