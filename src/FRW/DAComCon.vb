Imports Microsoft.Data.Sqlite

Namespace Global.TTDataAccess.FRW.TTDataAccess
''' <summary>
''' Holds one open connection, and its transaction, per unique id (menu + user + time), so that a
''' screen and the DAL and framework classes it calls all work on the same connection.
''' </summary>
Public Class DAComCon
    Public Enum UdtTransactionLevel
        ReadCommitted
        ReadCommited
        ReadUnCommitted
        RepeatableRead
        SERIALIZABLE
        SingleTxn
        tduDatabaseUpdate
        tran_atomicandserializable
        bkReadCommitted
        dTxnIsoLevelReadCommitted
        dTXNLEVEL_READCOMMITED
        rcReadUnCommitted
        Wait
    End Enum

    Private Shared ReadOnly colConn As New Dictionary(Of String, SqliteConnection)
    Private Shared ReadOnly colTxn As New Dictionary(Of String, SqliteTransaction)

    ''' <summary>
    ''' A screen that never set its unique id closes under Nothing, the same id as "".
    ''' </summary>
    Private Shared Function FnKey(ByVal strUnqID As String) As String
        Return If(strUnqID, "")
    End Function

    ''' <summary>
    ''' Opens the connection for strUnqID, or keeps the one already open under it. Without a
    ''' connection string (a screen's public method called before any other call set it) it opens
    ''' the configured database.
    ''' </summary>
    Public Function FuncCreateConnection(ByVal strUnqID As String, ByVal strConn As String) As Boolean
        SyncLock colConn
            If colConn.ContainsKey(FnKey(strUnqID)) Then Return True
            Dim objCon As New SqliteConnection(If(String.IsNullOrEmpty(strConn), New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr(), strConn))
            objCon.Open()
            colConn(FnKey(strUnqID)) = objCon
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Begins the transaction of strUnqID; SQLite runs every level as serializable. A transaction
    ''' already open is kept.
    ''' </summary>
    Public Function FuncBeginTransaction(ByVal strUnqID As String, Optional ByVal Level As UdtTransactionLevel = UdtTransactionLevel.ReadCommitted) As Boolean
        If colTxn.ContainsKey(FnKey(strUnqID)) Then Return True
        colTxn(FnKey(strUnqID)) = FuncGetConnection(strUnqID).BeginTransaction()
        Return True
    End Function

    ''' <summary>
    ''' Commits the open transaction; with none open it does nothing.
    ''' </summary>
    Public Function FuncCommitTransaction(ByVal strUnqID As String) As Boolean
        Return FnEndTransaction(strUnqID, True)
    End Function

    ''' <summary>
    ''' Rolls back the open transaction; with none open it does nothing.
    ''' </summary>
    Public Function FuncRollbackTransaction(ByVal strUnqID As String) As Boolean
        Return FnEndTransaction(strUnqID, False)
    End Function

    Private Function FnEndTransaction(ByVal strUnqID As String, ByVal blnCommit As Boolean) As Boolean
        Dim objTxn As SqliteTransaction = Nothing
        If Not colTxn.TryGetValue(FnKey(strUnqID), objTxn) Then Return False
        colTxn.Remove(FnKey(strUnqID))
        If blnCommit Then objTxn.Commit() Else objTxn.Rollback()
        Return True
    End Function

    ''' <summary>
    ''' Rolls back what is still open and closes the connection; closing twice does nothing.
    ''' </summary>
    Public Function FuncCloseConnection(ByVal strUnqID As String) As Boolean
        FuncRollbackTransaction(strUnqID)
        SyncLock colConn
            Dim objCon As SqliteConnection = Nothing
            If Not colConn.TryGetValue(FnKey(strUnqID), objCon) Then Return False
            colConn.Remove(FnKey(strUnqID))
            objCon.Dispose()
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' The answer of a DAL or framework call: the status in (0), the value in (1).
    ''' </summary>
    Public Shared Function FuncResult(ByVal strStatus As String, Optional ByVal strValue As String = "") As String()
        Dim arrRes(2) As String
        arrRes(0) = strStatus
        arrRes(1) = strValue
        Return arrRes
    End Function

    Public Function FuncIsOpen(ByVal strUnqID As String) As Boolean
        Return colConn.ContainsKey(FnKey(strUnqID))
    End Function

    Private Function FuncGetConnection(ByVal strUnqID As String) As SqliteConnection
        Dim objCon As SqliteConnection = Nothing
        If Not colConn.TryGetValue(FnKey(strUnqID), objCon) Then
            Throw New InvalidOperationException("No connection is open for " & strUnqID)
        End If
        Return objCon
    End Function

    ''' <summary>
    ''' A command on the connection of strUnqID, inside its transaction when one is open. The
    ''' parameters come in pairs: name, value.
    ''' </summary>
    Private Function FuncCommand(ByVal strUnqID As String, ByVal strSQL As String, ByVal arrParam() As Object) As SqliteCommand
        Dim objCmd As SqliteCommand = FuncGetConnection(strUnqID).CreateCommand()
        Dim objTxn As SqliteTransaction = Nothing
        If colTxn.TryGetValue(FnKey(strUnqID), objTxn) Then objCmd.Transaction = objTxn
        objCmd.CommandText = strSQL
        For i As Integer = 0 To arrParam.Length - 2 Step 2
            objCmd.Parameters.AddWithValue(arrParam(i), If(arrParam(i + 1) Is Nothing, DBNull.Value, arrParam(i + 1)))
        Next
        Return objCmd
    End Function

    Public Function FuncExecNonQuery(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As Integer
        Using objCmd As SqliteCommand = FuncCommand(strUnqID, strSQL, arrParam)
            Return objCmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function FuncExecScalar(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As Object
        Using objCmd As SqliteCommand = FuncCommand(strUnqID, strSQL, arrParam)
            Return objCmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Runs a query into a DataSet of one table named "Table", every value as text.
    ''' </summary>
    Public Function FuncGetDataSet(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As DataSet
        Dim dsOut As New DataSet
        Dim dtOut As DataTable = dsOut.Tables.Add("Table")
        Using objCmd As SqliteCommand = FuncCommand(strUnqID, strSQL, arrParam)
            Using objRdr As SqliteDataReader = objCmd.ExecuteReader()
                For i As Integer = 0 To objRdr.FieldCount - 1
                    dtOut.Columns.Add(objRdr.GetName(i), GetType(String))
                Next
                While objRdr.Read()
                    Dim drRow As DataRow = dtOut.NewRow()
                    For i As Integer = 0 To objRdr.FieldCount - 1
                        drRow(i) = If(objRdr.IsDBNull(i), "", Convert.ToString(objRdr.GetValue(i), Globalization.CultureInfo.InvariantCulture))
                    Next
                    dtOut.Rows.Add(drRow)
                End While
            End Using
        End Using
        Return dsOut
    End Function

    ''' <summary>
    ''' The answer of a select as the DAL classes give it: strFound with its rows as DataSet XML,
    ''' or strNone (with nothing) when it found none.
    ''' </summary>
    Public Function FuncGetResult(ByVal strUnqID As String, ByVal strSQL As String, ByVal strFound As String, ByVal strNone As String, ByVal ParamArray arrParam() As Object) As String()
        Dim dsSel As DataSet = FuncGetDataSet(strUnqID, strSQL, arrParam)
        If dsSel.Tables(0).Rows.Count = 0 Then Return FuncResult(strNone)
        Return FuncResult(strFound, New WELNONOFRW.FRW.TTDeveloper.StrManip().FnDSToXML(dsSel))
    End Function

    ''' <summary>
    ''' The columns of a table, as the database holds them.
    ''' </summary>
    Public Function FuncTableColumns(ByVal strUnqID As String, ByVal strTable As String) As List(Of String)
        Dim lstCol As New List(Of String)
        For Each drCol As DataRow In FuncGetDataSet(strUnqID, "SELECT name FROM pragma_table_info(@T)", "@T", strTable).Tables(0).Rows
            lstCol.Add(drCol("name"))
        Next
        If lstCol.Count = 0 Then Throw New ArgumentException("No table " & strTable)
        Return lstCol
    End Function

    ''' <summary>
    ''' Inserts the values of drRow whose columns the table has (names without regard to case, quoted,
    ''' so that a column may bear an SQL word such as LIMIT).
    ''' </summary>
    Public Function FuncInsertRow(ByVal strUnqID As String, ByVal strTable As String, ByVal drRow As DataRow) As Integer
        Dim lstCol As List(Of String) = FuncTableColumns(strUnqID, strTable).FindAll(Function(c) drRow.Table.Columns.Contains(c))
        Dim lstParam As New List(Of Object)
        For Each strCol As String In lstCol
            lstParam.Add("@" & strCol)
            lstParam.Add(drRow(strCol))
        Next
        Return FuncExecNonQuery(strUnqID, "INSERT INTO " & strTable & " (""" & String.Join(""", """, lstCol) & """) VALUES (@" & String.Join(", @", lstCol) & ")", lstParam.ToArray())
    End Function

    ''' <summary>
    ''' Updates the row whose key columns (comma separated) match drRow with its other values that
    ''' the table has. Returns the number of rows changed.
    ''' </summary>
    Public Function FuncUpdateRow(ByVal strUnqID As String, ByVal strTable As String, ByVal drRow As DataRow, ByVal strKeyCols As String) As Integer
        Dim arrKey() As String = strKeyCols.Split(","c).Select(Function(k) k.Trim()).ToArray()
        Dim lstCol As List(Of String) = FuncTableColumns(strUnqID, strTable).FindAll(Function(c) drRow.Table.Columns.Contains(c))
        Dim lstSet As New List(Of String), lstWhere As New List(Of String), lstParam As New List(Of Object)
        For Each strCol As String In lstCol
            If arrKey.Contains(strCol, StringComparer.OrdinalIgnoreCase) Then Continue For
            lstSet.Add("""" & strCol & """ = @" & strCol)
        Next
        For Each strCol As String In lstCol.Concat(arrKey.Where(Function(k) Not lstCol.Contains(k, StringComparer.OrdinalIgnoreCase)))
            lstParam.Add("@" & strCol)
            lstParam.Add(drRow(strCol))
        Next
        For Each strKey As String In arrKey
            lstWhere.Add("""" & strKey & """ = @" & strKey)
        Next
        Return FuncExecNonQuery(strUnqID, "UPDATE " & strTable & " SET " & String.Join(", ", lstSet) & " WHERE " & String.Join(" AND ", lstWhere), lstParam.ToArray())
    End Function
End Class
End Namespace
