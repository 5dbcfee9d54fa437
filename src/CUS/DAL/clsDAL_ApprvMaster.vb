Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.DAL
''' <summary>
''' A master table of the customer setup, one record per key column. Approve holds the record's
''' state: "N" new and waiting for approval, "M" a change waiting, "Y" approved. Each approved
''' version is copied to the table's _H history. The save calls take the screen XML and answer "-1"
''' for done, "0" for not, with the reply's ERRMSG in (1). The class of a table gives its name, key
''' column and stored fields, and names the public calls of its screen.
''' </summary>
Public MustInherit Class clsDAL_ApprvMaster
    Protected ReadOnly objTxn As New DAComCon
    Protected ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Protected ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Protected ReadOnly objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private ReadOnly strTableName As String
    Private ReadOnly strKeyCol As String
    Private ReadOnly strFieldCols As String

    ''' <summary>
    ''' A table strTable keyed by strKey, whose other stored fields are strFields (comma separated).
    ''' </summary>
    Protected Sub New(ByVal strTable As String, ByVal strKey As String, ByVal strFields As String)
        strTableName = strTable
        strKeyCol = strKey
        strFieldCols = strFields
    End Sub

    ''' <summary>
    ''' The table, which is also the table of the screen XML.
    ''' </summary>
    Friend ReadOnly Property TableName As String
        Get
            Return strTableName
        End Get
    End Property

    ''' <summary>
    ''' The key column.
    ''' </summary>
    Friend ReadOnly Property KeyCol As String
        Get
            Return strKeyCol
        End Get
    End Property

    ''' <summary>
    ''' The stored fields other than the key, comma separated.
    ''' </summary>
    Protected ReadOnly Property FieldCols As String
        Get
            Return strFieldCols
        End Get
    End Property

    ''' <summary>
    ''' The screen schema, used when the request's messages are read.
    ''' </summary>
    Public Property ScrXmlSchema As String

    ''' <summary>
    ''' DataSet XML of dsIn, or of a DataSet without tables when the query found no row, as the
    ''' screen reads "no record".
    ''' </summary>
    Private Function FnRowsXML(ByVal dsIn As DataSet) As String
        Return objTdll.FnDSToXML(If(dsIn.Tables(0).Rows.Count = 0, New DataSet, dsIn))
    End Function

    ''' <summary>
    ''' "-1" with DataSet XML of dsIn, or "0" when the query found no row.
    ''' </summary>
    Protected Function FnFoundResult(ByVal dsIn As DataSet) As String()
        If dsIn.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("0")
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsIn))
    End Function

    ''' <summary>
    ''' The request's ERRMSG with message strMsgID (its text in strLang) added.
    ''' </summary>
    Private Function FnMessage(ByVal strXML As String, ByVal strMsgID As String, ByVal strLang As String, Optional ByVal strParam As String = "") As String
        Dim Coln() As Collection = Nothing, dsScr As DataSet = Nothing, strErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(strXML, Coln, dsScr, strErrMsg, ScrXmlSchema)
        Dim strText As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strParam, objTdll.FNReadResource(strMsgID, strLang, "MSG"))
        Return objXMLMsg.FuncAppendMessage(strErrMsg, strMsgID, "PROCESS", strText, "")
    End Function

    ''' <summary>
    ''' The record of the screen XML, stamped with state strApprove and the user and log date of
    ''' its ENTITY.
    ''' </summary>
    Private Function FnRecord(ByVal strXML As String, ByVal strApprove As String) As DataRow
        Dim drRec As DataRow = objTdll.FnXMLTableToDS(strXML, TableName).Tables(0).Rows(0)
        For Each strCol As String In {"Approve", "LstModBy", "LstModDt"}
            If Not drRec.Table.Columns.Contains(strCol) Then drRec.Table.Columns.Add(strCol, GetType(String))
        Next
        drRec("Approve") = strApprove
        drRec("LstModBy") = FnEntity(strXML, "evUsrId")
        drRec("LstModDt") = FnEntity(strXML, "evLogDt")
        Return drRec
    End Function

    ''' <summary>
    ''' A value of the ENTITY of the screen XML, "" when it has none.
    ''' </summary>
    Private Function FnEntity(ByVal strXML As String, ByVal strName As String) As String
        Dim dtEnt As DataTable = objTdll.FnXMLTableToDS(strXML, "ENTITY").Tables(0)
        Return If(dtEnt.Columns.Contains(strName), CStr(dtEnt.Rows(0)(strName)), "")
    End Function

    ''' <summary>
    ''' True when the menu of the request keeps its records waiting for approval.
    ''' </summary>
    Private Function FnNeedsApproval(ByVal strUnqID As String, ByVal strXML As String) As Boolean
        Return objUnAuth.FnChkApprv(strUnqID, FnEntity(strXML, "evMnuId"))(0) = "-1"
    End Function

    ''' <summary>
    ''' Copies the approved record strKey to the history table.
    ''' </summary>
    Private Sub FnAddHistory(ByVal strUnqID As String, ByVal strKey As String)
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & TableName & "_H (" & KeyCol & ", " & FieldCols & ", LstModBy, LstModDt) SELECT " & KeyCol & ", " & FieldCols & ", LstModBy, LstModDt FROM " & TableName & " WHERE " & KeyCol & " = @Key", "@Key", strKey)
    End Sub

    ''' <summary>
    ''' Stores a new record: waiting for approval ("N", message P006) when the menu needs it,
    ''' else approved at once (message P020).
    ''' </summary>
    Protected Function FnInsRecord(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim blnApprv As Boolean = FnNeedsApproval(strUnqID, strXML)
        Dim drRec As DataRow = FnRecord(strXML, If(blnApprv, "N", "Y"))
        objTxn.FuncInsertRow(strUnqID, TableName, drRec)
        If blnApprv Then Return DAComCon.FuncResult("-1", FnMessage(strXML, "P006", FnEntity(strXML, "evUsrBrwLang")))
        FnAddHistory(strUnqID, drRec(KeyCol))
        Return DAComCon.FuncResult("-1", FnMessage(strXML, "P020", FnEntity(strXML, "evUsrBrwLang"), "Record created"))
    End Function

    ''' <summary>
    ''' By the request's evOprtnTag: "A" writes the screen's values and marks the record approved;
    ''' "R" drops a new record and brings back an approved one as it was (its stamp from the last
    ''' approved version in the history); "MC" marks the approved record as
    ''' having a change waiting, or, when the menu needs no approval, writes the change at once.
    ''' "0" when no record is in the state the operation needs.
    ''' </summary>
    Protected Function FnUpdRecord(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drRec As DataRow = FnRecord(strXML, "Y")
        Dim strKey As String = drRec(KeyCol)
        Dim intRows As Integer
        Select Case FnEntity(strXML, "evOprtnTag")
            Case "A"
                drRec.Table.Columns.Remove("LstModBy")
                drRec.Table.Columns.Remove("LstModDt")
                If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & " WHERE " & KeyCol & " = @Key AND Approve IN ('N', 'M')", "@Key", strKey)) > 0 Then
                    intRows = objTxn.FuncUpdateRow(strUnqID, TableName, drRec, KeyCol)
                    FnAddHistory(strUnqID, strKey)
                End If
            Case "R"
                intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & " WHERE " & KeyCol & " = @Key AND Approve = 'N'", "@Key", strKey) +
                          objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = 'Y', LstModBy = h.LstModBy, LstModDt = h.LstModDt FROM (SELECT LstModBy, LstModDt FROM " & TableName & "_H WHERE " & KeyCol &
                                                  " = @Key ORDER BY HDU_PK_ID DESC LIMIT 1) h WHERE " & KeyCol & " = @Key AND Approve = 'M'", "@Key", strKey)
            Case Else
                If FnNeedsApproval(strUnqID, strXML) Then
                    intRows = objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = 'M', LstModBy = @By, LstModDt = @Dt WHERE " & KeyCol & " = @Key AND Approve IN ('Y', 'M')",
                                                      "@By", drRec("LstModBy"), "@Dt", drRec("LstModDt"), "@Key", strKey)
                ElseIf CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & " WHERE " & KeyCol & " = @Key AND Approve = 'Y'", "@Key", strKey)) > 0 Then
                    intRows = objTxn.FuncUpdateRow(strUnqID, TableName, drRec, KeyCol)
                    FnAddHistory(strUnqID, strKey)
                End If
        End Select
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"), "")
    End Function

    ''' <summary>
    ''' The columns strCols of record strKey.
    ''' </summary>
    Protected Function FnSelRecord(ByVal strUnqID As String, ByVal strCols As String, ByVal strKey As String) As String
        Return FnRowsXML(objTxn.FuncGetDataSet(strUnqID, "SELECT " & strCols & " FROM " & TableName & " WHERE " & KeyCol & " = @Key", "@Key", strKey))
    End Function

    ''' <summary>
    ''' The approved version HDU_PK_ID = strPKID of the history (without the key).
    ''' </summary>
    Protected Function FnSelHistory(ByVal strUnqID As String, ByVal strPKID As String) As String
        Return FnRowsXML(objTxn.FuncGetDataSet(strUnqID, "SELECT " & FieldCols & ", LstModBy, LstModDt FROM " & TableName & "_H WHERE HDU_PK_ID = @PK", "@PK", strPKID))
    End Function

    ''' <summary>
    ''' "-1" with DataSet XML of the record's state (SendToEdit: "N", "M" or "Y" as Approve),
    ''' LstModBy and LstModDt; "0" when there is no record strKey.
    ''' </summary>
    Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strKey As String) As String()
        Return FnFoundResult(objTxn.FuncGetDataSet(strUnqID, "SELECT Approve AS SendToEdit, LstModBy, LstModDt FROM " & TableName & " WHERE " & KeyCol & " = @Key", "@Key", strKey))
    End Function

End Class
End Namespace
