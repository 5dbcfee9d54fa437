Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.DAL
''' <summary>
''' Identity types in CUS_tIdentities, one per ShrtDescr. Approve holds the record's state: "N" new
''' and waiting for approval, "M" a change waiting, "Y" approved. Each approved version is copied to
''' CUS_tIdentities_H. The save calls take the screen XML and answer "-1" for done, "0" for not,
''' with the reply's ERRMSG in (1).
''' </summary>
Public Class clsDAL_Identities
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private ReadOnly objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private Const TableName As String = "CUS_tIdentities"
    Private Const KeyCol As String = "ShrtDescr"
    Private Const FieldCols As String = "Descr"

    ''' <summary>
    ''' The screen schema, used when the request's messages are read.
    ''' </summary>
    Public Property ScrXmlSchema As String

    Private Function FnResult(ByVal strStatus As String, Optional ByVal strValue As String = "") As String()
        Dim arrRes(2) As String
        arrRes(0) = strStatus
        arrRes(1) = strValue
        Return arrRes
    End Function

    ''' <summary>
    ''' DataSet XML of dsIn, or of a DataSet without tables when the query found no row, as the
    ''' screen reads "no record".
    ''' </summary>
    Private Function FnRowsXML(ByVal dsIn As DataSet) As String
        Return objTdll.FnDSToXML(If(dsIn.Tables(0).Rows.Count = 0, New DataSet, dsIn))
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
    ''' Stores a new identity type: waiting for approval ("N", message P006) when the menu needs it,
    ''' else approved at once (message P020).
    ''' </summary>
    Public Function FuncCUS_sInsIdentities(ByVal strUnqID As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
        Dim blnApprv As Boolean = FnNeedsApproval(strUnqID, strXML)
        Dim drRec As DataRow = FnRecord(strXML, If(blnApprv, "N", "Y"))
        objTxn.FuncInsertRow(strUnqID, TableName, drRec)
        If blnApprv Then Return FnResult("-1", FnMessage(strXML, "P006", FnEntity(strXML, "evUsrBrwLang")))
        FnAddHistory(strUnqID, drRec(KeyCol))
        Return FnResult("-1", FnMessage(strXML, "P020", FnEntity(strXML, "evUsrBrwLang"), "Record created"))
    End Function

    ''' <summary>
    ''' By the request's evOprtnTag: "A" writes the screen's values and marks the record approved;
    ''' "R" drops a new record and keeps an approved one as it was; "MC" marks the approved record as
    ''' having a change waiting, or, when the menu needs no approval, writes the change at once.
    ''' "0" when no record is in the state the operation needs.
    ''' </summary>
    Public Function FuncCUS_sUpdIdentities(ByVal strUnqID As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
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
                          objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = 'Y' WHERE " & KeyCol & " = @Key AND Approve = 'M'", "@Key", strKey)
            Case Else
                If FnNeedsApproval(strUnqID, strXML) Then
                    intRows = objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = 'M', LstModBy = @By, LstModDt = @Dt WHERE " & KeyCol & " = @Key AND Approve IN ('Y', 'M')",
                                                      "@By", drRec("LstModBy"), "@Dt", drRec("LstModDt"), "@Key", strKey)
                ElseIf CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & " WHERE " & KeyCol & " = @Key AND Approve = 'Y'", "@Key", strKey)) > 0 Then
                    intRows = objTxn.FuncUpdateRow(strUnqID, TableName, drRec, KeyCol)
                    FnAddHistory(strUnqID, strKey)
                End If
        End Select
        Return FnResult(If(intRows > 0, "-1", "0"), "")
    End Function

    ''' <summary>
    ''' The stored fields of identity type strKey (without the short description), for the modify screen.
    ''' </summary>
    Public Function FuncCUS_sSelIdentities(ByVal strUnqID As String, ByVal strKey As String) As String
        Return FnRowsXML(objTxn.FuncGetDataSet(strUnqID, "SELECT " & FieldCols & " FROM " & TableName & " WHERE " & KeyCol & " = @Key", "@Key", strKey))
    End Function

    ''' <summary>
    ''' The stored fields of identity type strKey (without the short description) and who last
    ''' changed them, for the view screen.
    ''' </summary>
    Public Function FuncCUS_sSelIdentities_VW(ByVal strUnqID As String, ByVal strKey As String) As String
        Return FnRowsXML(objTxn.FuncGetDataSet(strUnqID, "SELECT " & FieldCols & ", LstModBy, LstModDt FROM " & TableName & " WHERE " & KeyCol & " = @Key", "@Key", strKey))
    End Function

    ''' <summary>
    ''' The approved version HDU_PK_ID = strPKID of the history (without the short description).
    ''' </summary>
    Public Function FuncCUS_sSelIdentities_H(ByVal strUnqID As String, ByVal strPKID As String) As String
        Return FnRowsXML(objTxn.FuncGetDataSet(strUnqID, "SELECT " & FieldCols & ", LstModBy, LstModDt FROM " & TableName & "_H WHERE HDU_PK_ID = @PK", "@PK", strPKID))
    End Function

    ''' <summary>
    ''' "-1" with DataSet XML of the record's state (SendToEdit: "N", "M" or "Y" as Approve),
    ''' LstModBy and LstModDt; "0" when there is no identity type strKey.
    ''' </summary>
    Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strKey As String) As String()
        Dim dsStat As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT Approve AS SendToEdit, LstModBy, LstModDt FROM " & TableName & " WHERE " & KeyCol & " = @Key", "@Key", strKey)
        If dsStat.Tables(0).Rows.Count = 0 Then Return FnResult("0")
        Return FnResult("-1", objTdll.FnDSToXML(dsStat))
    End Function

End Class
End Namespace
