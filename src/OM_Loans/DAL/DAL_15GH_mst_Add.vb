Imports TTDataAccess.FRW.TTDataAccess

Namespace Loans_DAL
''' <summary>
''' Mandates entered with whole start and end dates, kept in Lon_tNachmandate (the table of the NACH
''' screen, one mandate per branch and account). Status holds this screen's state: "N" new and
''' waiting for approval, "Y" approved; a change waits in the approval queue alone. The save calls
''' take the screen XML wrapped in MAINTAG and answer "-1" for done, "0" for not.
''' </summary>
Public Class DAL_15GH_mst_Add
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const TableName As String = "Lon_tNachmandate"
    Private Const KeyWhere As String = " WHERE BrID = @BrID AND Acctid = @Acctid"

    ''' <summary>
    ''' The screen's mandate row out of the MAINTAG XML, without the table's own number.
    ''' </summary>
    Private Function FnMandate(ByVal strXML As String) As DataRow
        Dim drMandate As DataRow = objTdll.FnXMLTableToDS(strXML, TableName).Tables(0).Rows(0)
        If drMandate.Table.Columns.Contains("Uniqueid") Then drMandate.Table.Columns.Remove("Uniqueid")
        If Not drMandate.Table.Columns.Contains("Status") Then drMandate.Table.Columns.Add("Status", GetType(String))
        Return drMandate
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
    ''' The stored mandate of account strAcctID (the first branch's, where several branches have one).
    ''' </summary>
    Public Function FnGetDSAField(ByVal strUnqID As String, ByVal strAcctID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID, "SELECT * FROM " & TableName & " WHERE Acctid = @ID ORDER BY BrID", "@ID", strAcctID)))
    End Function

    ''' <summary>
    ''' The grid of the screen: every mandate on account strAcctID.
    ''' </summary>
    Public Function FuncSelDSA_GRD(ByVal strUnqID As String, ByVal strAcctID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID,
            "SELECT Uniqueid, BrID, Debitamt, Maxamt, Frequency, Startdate, endate, Status FROM " & TableName & " WHERE Acctid = @ID ORDER BY BrID", "@ID", strAcctID)))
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
        drMandate("Status") = "N"
        objTxn.FuncInsertRow(strUnqID, TableName, drMandate)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "A" writes the screen's values and marks the mandate approved. "R" drops a new mandate and
    ''' keeps an approved one as it was. "0" when the account has no mandate.
    ''' </summary>
    Public Function FnSAM_sApprSerMst(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Dim drMandate As DataRow = FnMandate(strXML)
        Dim intRows As Integer
        If strOprtn = "A" Then
            drMandate("Status") = "Y"
            intRows = objTxn.FuncUpdateRow(strUnqID, TableName, drMandate, "BrID,Acctid")
        Else
            intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere & " AND Status = 'N'", "@BrID", drMandate("BrID"), "@Acctid", drMandate("Acctid")) +
                      CInt(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere, "@BrID", drMandate("BrID"), "@Acctid", drMandate("Acctid")))
        End If
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function
End Class
End Namespace
