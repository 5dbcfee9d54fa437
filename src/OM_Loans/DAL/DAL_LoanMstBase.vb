Imports TTDataAccess.FRW.TTDataAccess

Namespace Loans_DAL
''' <summary>
''' What the loan master DAL classes share: records kept in TableName, one per key (the branch and
''' the record's number), read from the screen XML wrapped in MAINTAG, with a state column: "N" new
''' and waiting for approval, "Y" approved. It reads the screen's row, checks its branch, answers a
''' refusal as a Msg table, stores a new record and approves or rejects a waiting one. Each class
''' passes its table, the screen's name for it, its key columns (the branch first, the record's
''' number last), its state column, its column renames and the sequence that numbers its records to
''' the constructor. The save calls answer "-1" for done, "0" for not.
''' </summary>
Public MustInherit Class DAL_LoanMstBase
    Protected ReadOnly objTxn As New DAComCon
    Protected ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objSeq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Protected ReadOnly TableName As String
    ''' <summary>
    ''' The key columns, comma separated, as FuncUpdateRow takes them; each is a parameter of its name.
    ''' </summary>
    Private ReadOnly KeyCols As String
    ''' <summary>
    ''' " WHERE " with each key column equal to its parameter, as in " WHERE BrID = @BrID AND AgentID = @AgentID".
    ''' </summary>
    Protected ReadOnly KeyWhere As String
    Private ReadOnly ScreenTable As String
    Private ReadOnly StateCol As String
    ''' <summary>
    ''' Screen column, then the table's column of the same value.
    ''' </summary>
    Private ReadOnly arrColMap(,) As String
    ''' <summary>
    ''' A screen column that the table numbers itself, left out of the row; "" for none.
    ''' </summary>
    Private ReadOnly DropCol As String
    ''' <summary>
    ''' The purpose of the branch's sequence that numbers new records; "" for none.
    ''' </summary>
    Private ReadOnly SeqPurpose As String

    Protected Sub New(ByVal strTable As String, ByVal strScreenTable As String, ByVal strKeyCols As String, ByVal strStateCol As String,
                      Optional ByVal arrMap(,) As String = Nothing, Optional ByVal strDropCol As String = "", Optional ByVal strSeqPurpose As String = "")
        TableName = strTable
        ScreenTable = strScreenTable
        KeyCols = strKeyCols
        KeyWhere = " WHERE " & String.Join(" AND ", strKeyCols.Split(","c).Select(Function(k) k & " = @" & k))
        StateCol = strStateCol
        arrColMap = arrMap
        DropCol = strDropCol
        SeqPurpose = strSeqPurpose
    End Sub

    ''' <summary>
    ''' The branch of the record the request asks for (BrID of its screen table): the records are
    ''' numbered per branch, so a read by number takes it as well.
    ''' </summary>
    Protected Function FnRequestBrID() As String
        Return WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnRequestValue(ScreenTable, "BrID")
    End Function

    ''' <summary>
    ''' The purpose of the sequence that numbers the new record drRow in its branch; "" for none.
    ''' </summary>
    Protected Overridable Function FnSeqPurpose(ByVal drRow As DataRow) As String
        Return SeqPurpose
    End Function

    ''' <summary>
    ''' The screen's row out of the MAINTAG XML, its columns named as the table names them, without
    ''' the column the table numbers itself, and with a column for the state.
    ''' </summary>
    Protected Overridable Function FnRow(ByVal strXML As String) As DataRow
        Dim dtRow As DataTable = objTdll.FnXMLTableToDS(strXML, ScreenTable).Tables(0)
        If arrColMap IsNot Nothing Then
            For i As Integer = 0 To arrColMap.GetUpperBound(0)
                If dtRow.Columns.Contains(arrColMap(i, 0)) Then dtRow.Columns(arrColMap(i, 0)).ColumnName = arrColMap(i, 1)
            Next
        End If
        If DropCol <> "" AndAlso dtRow.Columns.Contains(DropCol) Then dtRow.Columns.Remove(DropCol)
        If Not dtRow.Columns.Contains(StateCol) Then dtRow.Columns.Add(StateCol, GetType(String))
        Return dtRow.Rows(0)
    End Function

    ''' <summary>
    ''' The key parameters of drRow (name, value), then arrMore.
    ''' </summary>
    Protected Function FnKeyParams(ByVal drRow As DataRow, ByVal ParamArray arrMore() As Object) As Object()
        Dim lstParam As New List(Of Object)
        For Each strKey As String In KeyCols.Split(","c)
            lstParam.Add("@" & strKey)
            lstParam.Add(drRow(strKey))
        Next
        lstParam.AddRange(arrMore)
        Return lstParam.ToArray()
    End Function

    ''' <summary>
    ''' A Msg table, as the screen reads a refusal.
    ''' </summary>
    Protected Function FnMsg(ByVal strMsg As String) As String()
        Dim dsMsg As New DataSet
        dsMsg.Tables.Add("Table").Columns.Add("Msg", GetType(String))
        dsMsg.Tables(0).Rows.Add(strMsg)
        Return DAComCon.FuncResult("0", objTdll.FnDSToXML(dsMsg))
    End Function

    ''' <summary>
    ''' "-1" with the rows of query strSQL as DataSet XML.
    ''' </summary>
    Protected Function FnDSAnswer(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID, strSQL, arrParam)))
    End Function

    ''' <summary>
    ''' The number of stored records under the key of drRow, in state strState when one is given.
    ''' </summary>
    Protected Function FnKeyCount(ByVal strUnqID As String, ByVal drRow As DataRow, Optional ByVal strState As String = "") As Long
        Return CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere & " AND (@State = '' OR " & StateCol & " = @State)",
                                          FnKeyParams(drRow, "@State", strState)))
    End Function

    ''' <summary>
    ''' "-1" when the record's branch is in the branch master.
    ''' </summary>
    Public Function FnSAM_sChkBrid(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tBrMst WHERE BrID = @BrID", "@BrID", FnRow(strXML)("BrID"))
        If CLng(objCnt) = 0 Then Return FnMsg("Branch not found")
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "-1" when no record has the key of the screen's row nor, in any branch, meets strOrWhere on
    ''' the row's column strCol (parameter @strCol); else "0" with the branch that holds it as Msg.
    ''' </summary>
    Protected Function FnChkExists(ByVal strUnqID As String, ByVal strXML As String, ByVal strCol As String, ByVal strOrWhere As String) As String()
        Dim drRow As DataRow = FnRow(strXML)
        Dim objBr As Object = objTxn.FuncExecScalar(strUnqID, "SELECT BrID FROM " & TableName & KeyWhere & " OR " & strOrWhere & " ORDER BY BrID LIMIT 1",
                                                    FnKeyParams(drRow, "@" & strCol, drRow(strCol)))
        If objBr IsNot Nothing Then Return FnMsg(CStr(objBr))
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Stores drRow as a new record waiting for approval. Where a sequence numbers the records, it
    ''' is stored under the number the sequence takes for the number given (the screen takes it
    ''' next and, when it differs, answers P010 with it).
    ''' </summary>
    Protected Function FnInsertNew(ByVal strUnqID As String, ByVal drRow As DataRow) As String()
        Dim strNumCol As String = KeyCols.Split(","c).Last()
        If FnSeqPurpose(drRow) <> "" Then drRow(strNumCol) = objSeq.GetValueToTake(strUnqID, drRow(strNumCol), FnSeqPurpose(drRow), drRow("BrID")).ToString()
        drRow(StateCol) = "N"
        objTxn.FuncInsertRow(strUnqID, TableName, drRow)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Writes the values of drRow to the record of its key and marks it approved; the rows changed.
    ''' </summary>
    Protected Function FnApprove(ByVal strUnqID As String, ByVal drRow As DataRow) As Integer
        drRow(StateCol) = "Y"
        Return objTxn.FuncUpdateRow(strUnqID, TableName, drRow, KeyCols)
    End Function

    ''' <summary>
    ''' "A" writes the screen's values and marks the record approved; "R" drops a new record and
    ''' counts what FnRejectKept counts. "-1" when a row was written, dropped or counted, else "0".
    ''' </summary>
    Protected Function FnApprReject(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Dim drRow As DataRow = FnRow(strXML)
        Dim intRows As Integer
        If strOprtn = "A" Then
            intRows = FnApprove(strUnqID, drRow)
        Else
            intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere & " AND " & StateCol & " = 'N'", FnKeyParams(drRow)) +
                      FnRejectKept(strUnqID, drRow)
        End If
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' What a reject counts after a new record is dropped: by default the record of the key that is
    ''' kept as it was, so that rejecting a change to an approved record answers "-1".
    ''' </summary>
    Protected Overridable Function FnRejectKept(ByVal strUnqID As String, ByVal drRow As DataRow) As Integer
        Return CInt(FnKeyCount(strUnqID, drRow))
    End Function
End Class
End Namespace
