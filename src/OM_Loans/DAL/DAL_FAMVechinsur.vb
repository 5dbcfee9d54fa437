Imports TTDataAccess.FRW.TTDataAccess

Namespace Loans_DAL
''' <summary>
''' The insurance of the fixed assets that are vehicles, in FAM_tVechInsur, one record per branch and
''' asset, with the agent (SAM_tDSAgentMst) it was taken through. The screen names its table
''' SAM_tDSAgentMst after the agent screen it was made from. Approve holds the record's state: "N"
''' new and waiting for approval, "Y" approved (a change waits in the approval queue alone). The save
''' calls take the screen XML wrapped in MAINTAG and answer "-1" for done, "0" for not.
''' </summary>
Public Class DAL_FAMVechinsur
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const TableName As String = "FAM_tVechInsur"
    Private Const ScrTable As String = "SAM_tDSAgentMst"
    Private Const KeyWhere As String = " WHERE BrID = @BrID AND AssetID = @AssetID"

    ''' <summary>
    ''' The screen's vehicle row out of the MAINTAG XML, its columns named as the table names them.
    ''' </summary>
    Private Function FnVehicle(ByVal strXML As String) As DataRow
        Dim dtVeh As DataTable = objTdll.FnXMLTableToDS(strXML, ScrTable).Tables(0)
        If dtVeh.Columns.Contains("DOFPUR") Then dtVeh.Columns("DOFPUR").ColumnName = "Datofpur"
        If dtVeh.Columns.Contains("Typeofvec") Then dtVeh.Columns("Typeofvec").ColumnName = "Typeofvehicle"
        If Not dtVeh.Columns.Contains("Approve") Then dtVeh.Columns.Add("Approve", GetType(String))
        Return dtVeh.Rows(0)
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
    ''' The stored vehicle record of asset strAssetID in branch strBrID.
    ''' </summary>
    Public Function FnGetFAMdetails(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAssetID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID, "SELECT * FROM " & TableName & KeyWhere, "@BrID", strBrID, "@AssetID", strAssetID)))
    End Function

    ''' <summary>
    ''' The stored agent AgentID = strKeyID, from the agent master.
    ''' </summary>
    Public Function FnGetDSAField(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID, "SELECT * FROM SAM_tDSAgentMst WHERE AgentID = @ID ORDER BY BrID", "@ID", strKeyID)))
    End Function

    ''' <summary>
    ''' The grid of the screen: the vehicles insured through agent strKeyID.
    ''' </summary>
    Public Function FuncSelDSA_GRD(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID,
            "SELECT BrID, AssetID, Assetname, VGN, Insur, Insurto, Approve FROM " & TableName & " WHERE AgentID = @ID ORDER BY BrID, AssetID", "@ID", strKeyID)))
    End Function

    ''' <summary>
    ''' "-1" when the record's branch is in the branch master.
    ''' </summary>
    Public Function FnSAM_sChkBrid(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tBrMst WHERE BrID = @BrID", "@BrID", FnVehicle(strXML)("BrID"))
        If CLng(objCnt) = 0 Then Return FnMsg("Branch not found")
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "-1" when neither the asset in its branch nor, in any branch, the vehicle's chassis number
    ''' has a record; else "0" with the branch that holds it as Msg.
    ''' </summary>
    Public Function FnSAM_sDSAChkExists(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drVeh As DataRow = FnVehicle(strXML)
        Dim objBr As Object = objTxn.FuncExecScalar(strUnqID, "SELECT BrID FROM " & TableName & KeyWhere & " OR Chasisno = @Chasisno ORDER BY BrID LIMIT 1",
                                                    "@BrID", drVeh("BrID"), "@AssetID", drVeh("AssetID"), "@Chasisno", drVeh("Chasisno"))
        If objBr IsNot Nothing Then Return FnMsg(CStr(objBr))
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Stores a new record as waiting for approval.
    ''' </summary>
    Public Function FnSAM_sInsDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drVeh As DataRow = FnVehicle(strXML)
        drVeh("Approve") = "N"
        objTxn.FuncInsertRow(strUnqID, TableName, drVeh)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "A" writes the screen's values and marks the record approved; "R" drops a new record and
    ''' keeps an approved one as it was. "0" when the record is not stored.
    ''' </summary>
    Public Function FnSAM_sUPDDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Dim drVeh As DataRow = FnVehicle(strXML)
        Dim intRows As Integer
        If strOprtn = "A" Then
            drVeh("Approve") = "Y"
            intRows = objTxn.FuncUpdateRow(strUnqID, TableName, drVeh, "BrID,AssetID")
        Else
            intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere & " AND Approve = 'N'", "@BrID", drVeh("BrID"), "@AssetID", drVeh("AssetID")) +
                      CInt(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere, "@BrID", drVeh("BrID"), "@AssetID", drVeh("AssetID")))
        End If
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function
End Class
End Namespace
