Imports TTDataAccess.FRW.TTDataAccess

Namespace Loans_DAL
''' <summary>
''' NACH mandates in Lon_tNachmandate, one per branch and account. Approve holds the record's
''' state: "N" new and waiting for approval, "M" a change waiting, "Y" approved. The save calls take
''' the screen XML wrapped in MAINTAG and answer "-1" for done, "0" for not.
''' </summary>
Public Class DAL_Nach_mst_Add
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const TableName As String = "Lon_tNachmandate"
    Private Const KeyWhere As String = " WHERE BrID = @BrID AND Acctid = @Acctid"

    ''' <summary>
    ''' The screen's mandate row out of the MAINTAG XML.
    ''' </summary>
    Private Function FnMandate(ByVal strXML As String) As DataRow
        Return objTdll.FnXMLTableToDS(strXML, TableName).Tables(0).Rows(0)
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
    ''' The stored mandate Uniqueid = strKeyID.
    ''' </summary>
    Public Function FnGetDSAField(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID, "SELECT * FROM " & TableName & " WHERE Uniqueid = @ID", "@ID", strKeyID)))
    End Function

    ''' <summary>
    ''' The grid of the screen: every mandate on the account of mandate strKeyID.
    ''' </summary>
    Public Function FuncSelDSA_GRD(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID,
            "SELECT m.Uniqueid, m.Debitamt, m.Maxamt, m.Frequency, m.Cycle, m.Approve FROM " & TableName & " m JOIN " & TableName & " k ON k.BrID = m.BrID AND k.Acctid = m.Acctid WHERE k.Uniqueid = @ID ORDER BY m.Uniqueid", "@ID", strKeyID)))
    End Function

    ''' <summary>
    ''' "-1" when the mandate's branch is in the branch master.
    ''' </summary>
    Public Function FnSAM_sChkBrid(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tBrMst WHERE BrID = @BrID", "@BrID", FnMandate(strXML)("BrID"))
        If CLng(objCnt) = 0 Then Return FnMsg("Branch not found")
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Stores a new mandate as waiting for approval; "0" with a Msg when the account has one.
    ''' </summary>
    Public Function FnSAM_sSerTaxMstInsert(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drMandate As DataRow = FnMandate(strXML)
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere, "@BrID", drMandate("BrID"), "@Acctid", drMandate("Acctid"))
        If CLng(objCnt) > 0 Then Return FnMsg("Account already has a mandate")
        drMandate.Table.Columns.Remove("Uniqueid")
        drMandate("Approve") = "N"
        objTxn.FuncInsertRow(strUnqID, TableName, drMandate)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Marks the approved mandate as having a change waiting; "0" when there is no approved one.
    ''' </summary>
    Public Function FnSAM_sSerTaxMstInsertModify(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drMandate As DataRow = FnMandate(strXML)
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = 'M'" & KeyWhere & " AND Approve IN ('Y', 'M')", "@BrID", drMandate("BrID"), "@Acctid", drMandate("Acctid"))
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' "A" writes the screen's values and marks the mandate approved; "R" drops a new mandate and
    ''' keeps an approved one as it was. "0" when no mandate waits.
    ''' </summary>
    Public Function FnSAM_sApprSerMst(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Dim drMandate As DataRow = FnMandate(strXML)
        Dim intRows As Integer
        If strOprtn = "A" Then
            drMandate.Table.Columns.Remove("Uniqueid")
            drMandate("Approve") = "Y"
            intRows = objTxn.FuncUpdateRow(strUnqID, TableName, drMandate, "BrID,Acctid")
        Else
            intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere & " AND Approve = 'N'", "@BrID", drMandate("BrID"), "@Acctid", drMandate("Acctid")) +
                      objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = 'Y'" & KeyWhere & " AND Approve = 'M'", "@BrID", drMandate("BrID"), "@Acctid", drMandate("Acctid"))
        End If
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function
End Class
End Namespace
