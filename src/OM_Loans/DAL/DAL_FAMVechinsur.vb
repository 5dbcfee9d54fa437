Namespace Loans_DAL
''' <summary>
''' The insurance of the fixed assets that are vehicles, in FAM_tVechInsur, one record per branch and
''' asset, with the agent (SAM_tDSAgentMst) it was taken through. The screen names its table
''' SAM_tDSAgentMst after the agent screen it was made from. Approve holds the record's state: "N"
''' new and waiting for approval, "Y" approved (a change waits in the approval queue alone). The save
''' calls take the screen XML wrapped in MAINTAG and answer "-1" for done, "0" for not.
''' </summary>
Public Class DAL_FAMVechinsur
    Inherits DAL_LoanMstBase

    Public Sub New()
        MyBase.New("FAM_tVechInsur", "SAM_tDSAgentMst", "BrID,AssetID", "Approve", {{"DOFPUR", "Datofpur"}, {"Typeofvec", "Typeofvehicle"}})
    End Sub

    ''' <summary>
    ''' The stored vehicle record of asset strAssetID in branch strBrID.
    ''' </summary>
    Public Function FnGetFAMdetails(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAssetID As String) As String()
        Return FnDSAnswer(strUnqID, "SELECT * FROM " & TableName & KeyWhere, "@BrID", strBrID, "@AssetID", strAssetID)
    End Function

    ''' <summary>
    ''' The stored agent AgentID = strKeyID of the request's branch, from the agent master.
    ''' </summary>
    Public Function FnGetDSAField(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return FnDSAnswer(strUnqID, "SELECT * FROM SAM_tDSAgentMst WHERE AgentID = @ID AND BrID = @Br ORDER BY Category", "@ID", strKeyID, "@Br", FnRequestBrID())
    End Function

    ''' <summary>
    ''' The grid of the screen: the vehicles of the request's branch insured through agent strKeyID.
    ''' </summary>
    Public Function FuncSelDSA_GRD(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return FnDSAnswer(strUnqID,
            "SELECT BrID, AssetID, Assetname, VGN, Insur, Insurto, Approve FROM " & TableName & " WHERE AgentID = @ID AND BrID = @Br ORDER BY AssetID", "@ID", strKeyID, "@Br", FnRequestBrID())
    End Function

    ''' <summary>
    ''' "-1" when neither the asset in its branch nor, in any branch, the vehicle's chassis number
    ''' has a record; else "0" with the branch that holds it as Msg.
    ''' </summary>
    Public Function FnSAM_sDSAChkExists(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnChkExists(strUnqID, strXML, "Chasisno", "Chasisno = @Chasisno")
    End Function

    ''' <summary>
    ''' Stores a new record as waiting for approval.
    ''' </summary>
    Public Function FnSAM_sInsDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnInsertNew(strUnqID, FnRow(strXML))
    End Function

    ''' <summary>
    ''' "A" writes the screen's values and marks the record approved; "R" drops a new record and
    ''' keeps an approved one as it was. "0" when the record is not stored.
    ''' </summary>
    Public Function FnSAM_sUPDDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Return FnApprReject(strUnqID, strXML, strOprtn)
    End Function
End Class
End Namespace
