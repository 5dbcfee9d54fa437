Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' What the DAL classes of an employee's deductions share (income tax, professional tax, loans).
''' A record is kept in TableName under the employee (EmpNo) and its number (NumCol), one row per
''' state in Approve: "N" new and waiting for approval, "M" a change waiting beside the approved
''' row, "Y" approved (the row the pay run deducts). A new record takes its number from the
''' sequence SeqPurpose (branch ""), shown as Prefix and the number. The screens' copied customer
''' master members come from clsDAL_CustomerMaster. The save calls read the TBLCONTROL row of the
''' screen XML and answer "-1" for done, "0" for not.
''' </summary>
Public MustInherit Class clsDAL_EmpDeduction
    Inherits clsDAL_CustomerMaster
    Private ReadOnly objDedSeq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Protected ReadOnly TableName As String
    Private ReadOnly NumCol, SeqPurpose, Prefix As String
    ''' <summary>
    ''' Screen column, then the table's column of the same value.
    ''' </summary>
    Private ReadOnly arrColMap(,) As String
    ''' <summary>
    ''' " WHERE " the record's employee and number, as parameters @Emp and @Num.
    ''' </summary>
    Protected ReadOnly KeyWhere As String

    Protected Sub New(ByVal strTable As String, ByVal strNumCol As String, ByVal strSeqPurpose As String, ByVal strPrefix As String,
                      Optional ByVal arrMap(,) As String = Nothing)
        TableName = strTable
        NumCol = strNumCol
        SeqPurpose = strSeqPurpose
        Prefix = strPrefix
        arrColMap = arrMap
        KeyWhere = " WHERE EmpNo = @Emp AND " & strNumCol & " = @Num"
    End Sub

    ''' <summary>
    ''' The TBLCONTROL row of the screen XML (DataSet or screen form), its columns named as the table
    ''' names them, with a column for the state.
    ''' </summary>
    Protected Function FnRow(ByVal strXML As String) As DataRow
        Dim dtRow As DataTable = objTdll.FnXMLTableToDS(strXML, "TBLCONTROL").Tables(0)
        If arrColMap IsNot Nothing Then
            For i As Integer = 0 To arrColMap.GetUpperBound(0)
                If dtRow.Columns.Contains(arrColMap(i, 0)) Then dtRow.Columns(arrColMap(i, 0)).ColumnName = arrColMap(i, 1)
            Next
        End If
        If Not dtRow.Columns.Contains("Approve") Then dtRow.Columns.Add("Approve", GetType(String))
        Return dtRow.Rows(0)
    End Function

    ''' <summary>
    ''' The number of rows of the record in one of the states strStates (e.g. "NM").
    ''' </summary>
    Private Function FnCount(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strNum As String, ByVal strStates As String) As Long
        Return CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere & " AND instr(@States, Approve) > 0",
                                          "@Emp", strEmpNo, "@Num", strNum, "@States", strStates))
    End Function

    ''' <summary>
    ''' Takes the number shown (Prefix and the number) from the sequence; the next free one, with
    ''' Prefix, when it was taken meanwhile.
    ''' </summary>
    Private Function FnTakeShownNumber(ByVal strUnqID As String, ByVal strShown As String) As String
        Dim strNum As String = If(strShown.StartsWith(Prefix), strShown.Substring(Prefix.Length), strShown)
        Return Prefix & objTdll.FnXMLToDS(objDedSeq.SetNextValue(strUnqID, strNum, SeqPurpose, "", "")).Tables(0).Rows(0)("Value")
    End Function

    ''' <summary>
    ''' Stores the screen's record as new and waiting for approval ("N"), under the number it takes
    ''' from the sequence; "-1" with that number, or "0" when the employee is not in SAM_tEmpMaster.
    ''' </summary>
    Protected Function FnInsertNew(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strXML As String) As String()
        If Not FnEmpExists(strUnqID, strEmpNo) Then Return DAComCon.FuncResult("0")
        Dim drRow As DataRow = FnRow(strXML)
        drRow("EmpNo") = strEmpNo
        drRow(NumCol) = FnTakeShownNumber(strUnqID, drRow(NumCol))
        drRow("Approve") = "N"
        objTxn.FuncInsertRow(strUnqID, TableName, drRow)
        Return DAComCon.FuncResult("-1", drRow(NumCol))
    End Function

    ''' <summary>
    ''' Keeps the screen's values as a change of record strNum waiting for approval: they replace the
    ''' row that waits ("N" or "M"), or, beside an approved record, become a row "M". "0" when the
    ''' employee has no such record.
    ''' </summary>
    Protected Function FnChange(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strNum As String, ByVal strXML As String) As String()
        Dim objState As Object = objTxn.FuncExecScalar(strUnqID, "SELECT Approve FROM " & TableName & KeyWhere & " AND Approve <> 'Y'", "@Emp", strEmpNo, "@Num", strNum)
        If objState Is Nothing AndAlso FnCount(strUnqID, strEmpNo, strNum, "Y") = 0 Then Return DAComCon.FuncResult("0")
        Dim drRow As DataRow = FnRow(strXML)
        drRow("EmpNo") = strEmpNo
        drRow(NumCol) = strNum
        drRow("Approve") = If(objState, "M")
        FnDropWaiting(strUnqID, strEmpNo, strNum)
        objTxn.FuncInsertRow(strUnqID, TableName, drRow)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Makes the row of record strNum that waits the approved one. "0" when nothing of the record
    ''' waits.
    ''' </summary>
    Protected Function FnApproveWaiting(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strNum As String) As String()
        If FnCount(strUnqID, strEmpNo, strNum, "NM") = 0 Then Return DAComCon.FuncResult("0")
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere & " AND Approve = 'Y'", "@Emp", strEmpNo, "@Num", strNum)
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = 'Y'" & KeyWhere, "@Emp", strEmpNo, "@Num", strNum)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' The tax screens' approval: the waiting record of the screen's number, as the maker saved it,
    ''' becomes the approved one; "0" when none waits.
    ''' </summary>
    Public Function FnAppIncTax(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strXML As String) As String()
        Return FnApproveWaiting(strUnqID, strEmpNo, FnRow(strXML)(NumCol))
    End Function

    ''' <summary>
    ''' Drops what of record strNum waits (a new record, or a change beside the approved one): "-1"
    ''' when a row was dropped, else "0".
    ''' </summary>
    Protected Function FnDropWaiting(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strNum As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere & " AND Approve <> 'Y'", "@Emp", strEmpNo, "@Num", strNum)
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' "-1" with the approved record strNum of the employee as DataSet XML (its columns also under
    ''' the screen's names), while nothing of it waits for approval; else "0".
    ''' </summary>
    Protected Function FnFetchApproved(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strNum As String) As String()
        If FnCount(strUnqID, strEmpNo, strNum, "NM") > 0 Then Return DAComCon.FuncResult("0")
        Dim strCols As String = "*"
        If arrColMap IsNot Nothing Then
            For i As Integer = 0 To arrColMap.GetUpperBound(0)
                strCols &= ", " & arrColMap(i, 1) & " AS " & arrColMap(i, 0)
            Next
        End If
        Return FnFetch(strUnqID, "SELECT " & strCols & " FROM " & TableName & KeyWhere & " AND Approve = 'Y'", "@Emp", strEmpNo, "@Num", strNum)
    End Function
End Class
End Namespace
