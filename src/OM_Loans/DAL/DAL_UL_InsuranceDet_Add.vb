Imports TTDataAccess.FRW.TTDataAccess

Namespace Loans_DAL
''' <summary>
''' The life and property insurance of a loan file, in Lon_tULInsuranceDet, one per branch and file
''' number. Approve holds the record's state: "N" new and waiting for approval, "Y" approved; a
''' change waits in the approval queue alone. The save calls take the screen XML wrapped in MAINTAG
''' and answer "-1" for done, "0" for not.
''' </summary>
Public Class DAL_UL_InsuranceDet_Add
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const TableName As String = "Lon_tULInsuranceDet"
    Private Const ScreenTable As String = "SAM_tDSAgentMst"
    Private Const KeyWhere As String = " WHERE BrID = @BrID AND FileNumber = @FileNumber"

    ''' <summary>
    ''' The screen's insurance row out of the MAINTAG XML, with a column for the state.
    ''' </summary>
    Private Function FnInsurance(ByVal strXML As String) As DataRow
        Dim drIns As DataRow = objTdll.FnXMLTableToDS(strXML, ScreenTable).Tables(0).Rows(0)
        If Not drIns.Table.Columns.Contains("Approve") Then drIns.Table.Columns.Add("Approve", GetType(String))
        Return drIns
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
    ''' The grid of the screen: the insurance of file strFileNo, one row a branch.
    ''' </summary>
    Public Function FuncSelDSA_GRD(ByVal strUnqID As String, ByVal strFileNo As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID,
            "SELECT BrID, FileNumber, Lpolicynumber, Lvaldt, Ppolicynumber, Pvaldt, Approve FROM " & TableName & " WHERE FileNumber = @ID ORDER BY BrID", "@ID", strFileNo)))
    End Function

    ''' <summary>
    ''' "-1" when the record's branch is in the branch master.
    ''' </summary>
    Public Function FnSAM_sChkBrid(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tBrMst WHERE BrID = @BrID", "@BrID", FnInsurance(strXML)("BrID"))
        If CLng(objCnt) = 0 Then Return FnMsg("Branch not found")
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Stores the insurance of a new file as waiting for approval; "0" with the branch as Msg when
    ''' the branch has the file already.
    ''' </summary>
    Public Function FnSAM_sInsDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drIns As DataRow = FnInsurance(strXML)
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere, "@BrID", drIns("BrID"), "@FileNumber", drIns("FileNumber"))
        If CLng(objCnt) > 0 Then Return FnMsg(drIns("BrID"))
        drIns("Approve") = "N"
        objTxn.FuncInsertRow(strUnqID, TableName, drIns)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "A" writes the screen's values and marks the record approved. "R" drops a new record and
    ''' keeps an approved one as it was. "0" when the branch has no record of the file.
    ''' </summary>
    Public Function FnSAM_sUPDDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Dim drIns As DataRow = FnInsurance(strXML)
        Dim intRows As Integer
        If strOprtn = "A" Then
            drIns("Approve") = "Y"
            intRows = objTxn.FuncUpdateRow(strUnqID, TableName, drIns, "BrID,FileNumber")
        Else
            intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere & " AND Approve = 'N'", "@BrID", drIns("BrID"), "@FileNumber", drIns("FileNumber")) +
                      CInt(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere, "@BrID", drIns("BrID"), "@FileNumber", drIns("FileNumber")))
        End If
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function
End Class
End Namespace
