Imports TTDataAccess.FRW.TTDataAccess

Namespace Global.WELNONOFRW.FRW.TTParty
''' <summary>
''' The address store shared by the screens: SAM_tAddDetl holds the addresses of a party, named by
''' PURPOSE (e.g. "CUS") and ID (the party's id), one row per address. The screens hand addresses as
''' &lt;NewDataSet&gt;&lt;ITEMDET PURPOSE=".." ID=".." SUBID=".." ADDTYPE=".." ... STATUS=".." /&gt;
''' with STATUS "I" (new), "U" (stored) or "D" (to be removed), and the approval columns APPROVE,
''' REJECT, SENDTOEDIT and the audit columns that the screen stamps. Addresses that a save replaces
''' are kept, where they were approved, in SAM_tAddDetl_H, one HistID for each save, taken from the
''' sequence HISTID that the screens keeping their own versions beside the addresses take theirs
''' from too (so the ids of both follow one another in time). Each method
''' runs on the screen's connection and answers "-1" for done (with DataSet XML for the fetches) or
''' "0" (nothing found).
''' </summary>
Public Class DAL_Address
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const TableName As String = "SAM_tAddDetl"
    Private Const KeyWhere As String = " WHERE PURPOSE = @P AND ID = @ID"

    ''' <summary>
    ''' Takes the next id of the sequence HISTID that numbers the versions kept in history table
    ''' strHistTable (not below the ids it holds).
    ''' </summary>
    Public Shared Function FnNextHistID(ByVal strUnqID As String, ByVal strHistTable As String) As Long
        Dim objTxn As New DAComCon
        Return New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator().TakeValue(strUnqID, CStr(objTxn.FuncExecScalar(strUnqID, "SELECT COALESCE(MAX(HistID), 0) + 1 FROM " & strHistTable)), "HISTID")
    End Function

    ''' <summary>
    ''' Copies the approved addresses of PURPOSE/ID, where it has any, into the history under a new
    ''' HistID.
    ''' </summary>
    Private Sub FnKeepHistory(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strID As String)
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere & " AND APPROVE = 'Y'", "@P", strPurpose, "@ID", strID)) = 0 Then Return
        Dim lngHist As Long = FnNextHistID(strUnqID, TableName & "_H")
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & TableName & "_H SELECT @H, * FROM " & TableName & KeyWhere & " AND APPROVE = 'Y'", "@H", lngHist, "@P", strPurpose, "@ID", strID)
    End Sub

    ''' <summary>
    ''' Writes the addresses of strXML. strReplace "Y": they replace the stored addresses of their
    ''' PURPOSE/ID (which go to the history); "N": they are added. strOprtn "R" (a rejected change)
    ''' writes none of them: the stored addresses that were not approved are removed and the last
    ''' approved ones in the history come back. Rows with STATUS "D" are not written.
    ''' </summary>
    Public Function FuncSetToDB(ByVal strUnqID As String, ByVal strXML As String, ByVal strReplace As String, ByVal strOprtn As String) As String()
        Dim dsAdd As DataSet = objTdll.FnXMLToDS(strXML)
        If dsAdd.Tables.Count = 0 Then Return DAComCon.FuncResult("-1")
        Dim dtAdd As DataTable = dsAdd.Tables(0)
        If Not dtAdd.Columns.Contains("STATUS") Then dtAdd.Columns.Add("STATUS", GetType(String))
        For Each drKey As DataRow In dtAdd.DefaultView.ToTable(True, "PURPOSE", "ID").Rows
            Dim strPurpose As String = drKey("PURPOSE"), strID As String = drKey("ID")
            If strOprtn = "R" Then
                Dim intPending As Integer = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere & " AND COALESCE(APPROVE, '') <> 'Y'", "@P", strPurpose, "@ID", strID)
                If intPending > 0 Then
                    objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere, "@P", strPurpose, "@ID", strID)
                    objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & TableName & " SELECT " & String.Join(", ", objTxn.FuncTableColumns(strUnqID, TableName)) & " FROM " & TableName & "_H" & KeyWhere &
                                            " AND HistID = (SELECT MAX(HistID) FROM " & TableName & "_H" & KeyWhere & ")", "@P", strPurpose, "@ID", strID)
                End If
                Continue For
            End If
            If strReplace = "Y" Then
                FnKeepHistory(strUnqID, strPurpose, strID)
                objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere, "@P", strPurpose, "@ID", strID)
            End If
            For Each drAdd As DataRow In dtAdd.Select("PURPOSE = '" & strPurpose.Replace("'", "''") & "' AND ID = '" & strID.Replace("'", "''") & "'")
                If Convert.ToString(drAdd("STATUS")) = "D" Then Continue For
                drAdd("STATUS") = "U"
                objTxn.FuncInsertRow(strUnqID, TableName, drAdd)
            Next
        Next
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "-1" with the rows of a select as DataSet XML, "0" when it found none.
    ''' </summary>
    Private Function FnFetch(ByVal strUnqID As String, ByVal strSQL As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String, Optional ByVal strHist As String = "") As String()
        If Not String.IsNullOrEmpty(strSubID) Then strSQL &= " AND SUBID = @S"
        Dim dsAdd As DataSet = objTxn.FuncGetDataSet(strUnqID, strSQL, "@P", strPurpose, "@ID", strID, "@S", strSubID, "@H", strHist)
        If dsAdd.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("0")
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsAdd))
    End Function

    ''' <summary>
    ''' The stored addresses of party strID (of SUBID strSubID when one is given).
    ''' </summary>
    Public Function FuncFetchAddDetail(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
        Return FnFetch(strUnqID, "SELECT * FROM " & TableName & KeyWhere, strID, strPurpose, strSubID)
    End Function

    ''' <summary>
    ''' The approved addresses of party strID, as a view shows them.
    ''' </summary>
    Public Function FuncViewAddDetail(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
        Return FnFetch(strUnqID, "SELECT * FROM " & TableName & KeyWhere & " AND APPROVE = 'Y'", strID, strPurpose, strSubID)
    End Function

    ''' <summary>
    ''' The addresses of party strID in the version the request asks for (its TBLCONTROLDEF/HDU_PK_ID,
    ''' a HISTID): those that the first save after that version replaced, or the approved ones when
    ''' none was replaced since. Without a version asked for, those that the last change replaced.
    ''' </summary>
    Public Function FuncFetchAddDetail_H(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
        Dim strHist As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnRequestValue("TBLCONTROLDEF", "HDU_PK_ID")
        Dim arrAdd() As String = FnFetch(strUnqID, "SELECT * FROM " & TableName & "_H" & KeyWhere & " AND HistID = (SELECT " & If(strHist = "", "MAX(HistID)", "MIN(HistID)") & " FROM " & TableName & "_H" & KeyWhere &
                                         If(strHist = "", "", " AND HistID > @H") & ")", strID, strPurpose, strSubID, strHist)
        Return If(arrAdd(0) = "-1" OrElse strHist = "", arrAdd, FuncViewAddDetail(strUnqID, strID, strPurpose, strSubID))
    End Function
End Class
End Namespace
