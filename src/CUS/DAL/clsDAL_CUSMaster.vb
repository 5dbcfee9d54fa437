Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.DAL
''' <summary>
''' A customer setup master in one table, one record per code in its key column. Approve holds the
''' record's state: "N" new and waiting for approval, "M" approved with a change waiting, "Y"
''' approved. An approved version that a change replaces is kept in the table's twin with "_H"
''' under its HistID. The save calls take the screen XML and answer "-1" for done, "0" for not, with
''' an ERRMSG in (1). The class gives the table, its key column and its data columns (the ones
''' besides the key and the status columns).
''' </summary>
Public MustInherit Class clsDAL_CUSMaster
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private ReadOnly objUna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private Const StatusCols As String = "Approve, SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"
    Private ReadOnly TableName, KeyCol, DataCols As String

    ''' <summary>
    ''' The master in table strTable keyed by strKeyCol; strDataCols lists its other columns, as the
    ''' selects answer them before the status columns.
    ''' </summary>
    Protected Sub New(ByVal strTable As String, ByVal strKeyCol As String, ByVal strDataCols As String)
        TableName = strTable
        KeyCol = strKeyCol
        DataCols = strDataCols
    End Sub

    ''' <summary>
    ''' strStatus with an ERRMSG holding message strMsgID.
    ''' </summary>
    Private Function FnMsg(ByVal strStatus As String, ByVal strMsgID As String, ByVal strType As String) As String()
        Return DAComCon.FuncResult(strStatus, objXMLMsg.FuncAppendMessage("", strMsgID, strType, objTdll.FNReadResource(strMsgID, "en-US", "MSG")))
    End Function

    ''' <summary>
    ''' The named row of the screen XML (ENTITY or the master's table).
    ''' </summary>
    Private Function FnRow(ByVal strXML As String, ByVal strTable As String) As DataRow
        Return objTdll.FnXMLTableToDS(strXML, strTable).Tables(0).Rows(0)
    End Function

    Private Sub FnSet(ByVal drRow As DataRow, ByVal strCol As String, ByVal strValue As String)
        If Not drRow.Table.Columns.Contains(strCol) Then drRow.Table.Columns.Add(strCol, GetType(String))
        drRow(strCol) = strValue
    End Sub

    ''' <summary>
    ''' The stored record's Approve, or "" when there is none.
    ''' </summary>
    Private Function FnState(ByVal strUnqID As String, ByVal strCode As String) As String
        Return Convert.ToString(objTxn.FuncExecScalar(strUnqID, "SELECT Approve FROM " & TableName & " WHERE " & KeyCol & " = @K", "@K", strCode))
    End Function

    ''' <summary>
    ''' Copies the stored record into the history table before a change replaces it, as it stood
    ''' approved (Approve "Y", SendToEdit "N"), not in the state of the change that waits.
    ''' </summary>
    Private Sub FnKeepHistory(ByVal strUnqID As String, ByVal strCode As String)
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & TableName & "_H (" & KeyCol & ", " & DataCols & ", " & StatusCols & ") SELECT " & KeyCol & ", " & DataCols & ", " & StatusCols.Replace("Approve, SendToEdit", "'Y', 'N'") &
                                " FROM " & TableName & " WHERE " & KeyCol & " = @K", "@K", strCode)
    End Sub

    ''' <summary>
    ''' Stores a new record: approved at once where the menu needs no approval, else waiting ("N").
    ''' "0" with V012 when the code is taken.
    ''' </summary>
    Protected Function FnInsRec(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drEnt As DataRow = FnRow(strXML, "ENTITY")
        Dim drRec As DataRow = FnRow(strXML, TableName)
        If FnState(strUnqID, drRec(KeyCol)) <> "" Then Return FnMsg("0", "V012", "VALIDATION")
        Dim blnApprv As Boolean = objUna.FnChkApprv(strUnqID, drEnt("evMnuId"))(0) <> "0"
        FnSet(drRec, "Approve", If(blnApprv, "N", "Y"))
        FnSet(drRec, "SendToEdit", If(blnApprv, "Y", "N"))
        FnSet(drRec, "CrtdBy", drEnt("evUsrId"))
        FnSet(drRec, "CrtdDt", drEnt("evLogDt"))
        objTxn.FuncInsertRow(strUnqID, TableName, drRec)
        Return FnMsg("-1", If(blnApprv, "P006", "P003"), "PROCESS")
    End Function

    ''' <summary>
    ''' Acts on the stored record as the screen's operation (evOprtnTag) asks: MC writes the change
    ''' where the menu needs no approval, else marks the record "M" until approval (the change's
    ''' user and date wait in the queue); A writes the values waiting in the approval queue (the
    ''' request's when none waits), with a change's user and date as LstModBy and LstModDt, and
    ''' marks it approved; R drops a new record and keeps an approved one as it was. "0" when there is no record to act on.
    ''' </summary>
    Protected Function FnUpdRec(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drEnt As DataRow = FnRow(strXML, "ENTITY")
        Dim drRec As DataRow = FnRow(strXML, TableName)
        Dim strCode As String = drRec(KeyCol)
        Dim strState As String = FnState(strUnqID, strCode)
        Dim intRows As Integer
        If strState = "" Then Return DAComCon.FuncResult("0")
        Select Case drEnt("evOprtnTag")
            Case "A"
                Dim arrUna() As String = objUna.FnFetchFrmUnAuth(strUnqID, drEnt("evMnuId"), strCode, drEnt("evBrId"))
                If arrUna(0) = "-1" Then
                    Dim drUna As DataRow = objTdll.FnXMLToDS(arrUna(1)).Tables(0).Rows(0)
                    drRec = FnRow(drUna("XMLData"), TableName)
                    If strState = "M" Then FnSet(drRec, "LstModBy", drUna("CrtdBy")) : FnSet(drRec, "LstModDt", drUna("CrtdDt"))
                End If
                If strState = "M" Then FnKeepHistory(strUnqID, strCode)
                FnSet(drRec, "Approve", "Y")
                FnSet(drRec, "SendToEdit", "N")
                FnSet(drRec, "LstApprvdBy", drEnt("evUsrId"))
                FnSet(drRec, "LstApprvdDt", drEnt("evLogDt"))
                intRows = objTxn.FuncUpdateRow(strUnqID, TableName, drRec, KeyCol)
            Case "R"
                intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & " WHERE " & KeyCol & " = @K AND Approve = 'N'", "@K", strCode) +
                          objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = 'Y', SendToEdit = 'N' WHERE " & KeyCol & " = @K AND Approve = 'M'", "@K", strCode)
            Case Else
                If objUna.FnChkApprv(strUnqID, drEnt("evMnuId"))(0) <> "0" Then
                    intRows = objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = CASE Approve WHEN 'N' THEN 'N' ELSE 'M' END, SendToEdit = 'Y' WHERE " & KeyCol & " = @K", "@K", strCode)
                Else
                    FnKeepHistory(strUnqID, strCode)
                    FnSet(drRec, "Approve", "Y")
                    FnSet(drRec, "SendToEdit", "N")
                    FnSet(drRec, "LstModBy", drEnt("evUsrId"))
                    FnSet(drRec, "LstModDt", drEnt("evLogDt"))
                    intRows = objTxn.FuncUpdateRow(strUnqID, TableName, drRec, KeyCol)
                End If
        End Select
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' DataSet XML of a select, or "" (no tables) when it found no row.
    ''' </summary>
    Private Function FnSelect(ByVal strUnqID As String, ByVal strSQL As String, ByVal strValue As String) As String
        Dim dsSel As DataSet = objTxn.FuncGetDataSet(strUnqID, strSQL, "@V", strValue)
        Return If(dsSel.Tables(0).Rows.Count = 0, "", objTdll.FnDSToXML(dsSel))
    End Function

    ''' <summary>
    ''' The stored record, without its key column (the screen adds it); "" when there is none.
    ''' </summary>
    Protected Function FnSelRec(ByVal strUnqID As String, ByVal strCode As String) As String
        Return FnSelect(strUnqID, "SELECT " & DataCols & ", " & StatusCols & " FROM " & TableName & " WHERE " & KeyCol & " = @V", strCode)
    End Function

    ''' <summary>
    ''' The record as approved (not one that was never approved); "" when there is none.
    ''' </summary>
    Protected Function FnSelApprvd(ByVal strUnqID As String, ByVal strCode As String) As String
        Return FnSelect(strUnqID, "SELECT " & DataCols & ", " & StatusCols & " FROM " & TableName & " WHERE " & KeyCol & " = @V AND Approve IN ('Y', 'M')", strCode)
    End Function

    ''' <summary>
    ''' The replaced version HistID = strPKID; "" when there is none.
    ''' </summary>
    Protected Function FnSelHist(ByVal strUnqID As String, ByVal strPKID As String) As String
        Return FnSelect(strUnqID, "SELECT " & DataCols & ", " & StatusCols & " FROM " & TableName & "_H WHERE HistID = @V", strPKID)
    End Function

    ''' <summary>
    ''' "-1" with SendToEdit, LstModBy and LstModDt of the record, "0" when there is none.
    ''' </summary>
    Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strCode As String) As String()
        Dim strSel As String = FnSelect(strUnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM " & TableName & " WHERE " & KeyCol & " = @V", strCode)
        Return DAComCon.FuncResult(If(strSel = "", "0", "-1"), strSel)
    End Function
End Class
End Namespace
