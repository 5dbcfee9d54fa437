Imports TTDataAccess.FRW.TTDataAccess

Namespace Global.WELNONOFRW.FRW.TTUnAuthorized
''' <summary>
''' The approval queue: new and changed records wait in TT_tUnAuth, one entry per menu, key and
''' branch, until a second user approves or rejects them. Each method runs on the connection that
''' the screen opened under strUnqID and answers a String() with the status in (0).
''' </summary>
Public Class TTUnAuthorized
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const KeyWhere As String = " WHERE MnuID = @Mnu AND KeyVal = @Key AND BrID = @Br"

    Public Function FuncInitComp() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' "0" when the menu is set in TT_tMenuApprv to need no approval (its records are written at
    ''' once), "-1" when its records wait in the queue.
    ''' </summary>
    Public Function FnChkApprv(ByVal strUnqID As String, ByVal strMnuID As String) As String()
        Dim objReq As Object = objTxn.FuncExecScalar(strUnqID, "SELECT ApprvReq FROM TT_tMenuApprv WHERE MnuID = @Mnu", "@Mnu", strMnuID)
        Return DAComCon.FuncResult(If(objReq IsNot Nothing AndAlso CStr(objReq) = "N", "0", "-1"))
    End Function

    ''' <summary>
    ''' Queues strXML: "-1" with the entry's HDU_PK_ID. A key already waiting keeps its entry, which
    ''' then holds this save.
    ''' </summary>
    Public Function FnInsertUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strDispFld As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal strXML As String) As String()
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO TT_tUnAuth (MnuID, KeyVal, BrID, DispFld, CrtdBy, CrtdDt, XMLData) VALUES (@Mnu, @Key, @Br, @Disp, @Usr, @Dt, @XML)" &
                                " ON CONFLICT (MnuID, KeyVal, BrID) DO UPDATE SET DispFld = excluded.DispFld, CrtdBy = excluded.CrtdBy, CrtdDt = excluded.CrtdDt, XMLData = excluded.XMLData",
                                "@Mnu", strMnuID, "@Key", strKey, "@Br", strBrID, "@Disp", strDispFld, "@Usr", strUsrID, "@Dt", strDtTime, "@XML", strXML)
        Return DAComCon.FuncResult("-1", CStr(objTxn.FuncExecScalar(strUnqID, "SELECT HDU_PK_ID FROM TT_tUnAuth" & KeyWhere, "@Mnu", strMnuID, "@Key", strKey, "@Br", strBrID)))
    End Function

    ''' <summary>
    ''' Replaces the XML of the waiting entry: "-1", or "0" when none is waiting.
    ''' </summary>
    Public Function FnUpdateUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strDispFld As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "UPDATE TT_tUnAuth SET DispFld = @Disp, XMLData = @XML, CrtdBy = @Usr, CrtdDt = @Dt" & KeyWhere,
                                                         "@Disp", strDispFld, "@XML", strXML, "@Usr", strUsrID, "@Dt", strDtTime, "@Mnu", strMnuID, "@Key", strKey, "@Br", strBrID)
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' "0" when nothing waits for the key; else "-1" with DataSet XML whose first cell is the
    ''' queued XML.
    ''' </summary>
    Public Function FnFetchFrmUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String) As String()
        Dim dsUna As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT XMLData, HDU_PK_ID, CrtdBy, CrtdDt FROM TT_tUnAuth" & KeyWhere, "@Mnu", strMnuID, "@Key", strKey, "@Br", strBrID)
        If dsUna.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("0")
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsUna))
    End Function

    ''' <summary>
    ''' The entry HDU_PK_ID = strPKID: "-1" with DataSet XML whose first cell is the queued XML, or
    ''' "0" when there is none.
    ''' </summary>
    Public Function FnGETUnAuth(ByVal strUnqID As String, ByVal strPKID As String) As String()
        Dim dsUna As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT XMLData, MnuID, KeyVal, BrID, CrtdBy, CrtdDt FROM TT_tUnAuth WHERE HDU_PK_ID = @PK", "@PK", strPKID)
        If dsUna.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("0")
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsUna))
    End Function

    ''' <summary>
    ''' Approves the waiting entry: "1" with DataSet XML whose first cell is the queued XML; "2"
    ''' when nothing waits for the key; "5" when the approver is the user who queued it. The entry
    ''' stays until FnDeleteUnAuth removes it.
    ''' </summary>
    Public Function FnApprove(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
        Dim arrRes() As String = FnFetchFrmUnAuth(strUnqID, strMnuID, strKey, strBrID)
        If arrRes(0) = "0" Then Return DAComCon.FuncResult("2")
        If objTdll.FnXMLToDS(arrRes(1)).Tables(0).Rows(0)("CrtdBy") = strUsrID Then Return DAComCon.FuncResult("5")
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE TT_tUnAuth SET ApprvdBy = @Usr, ApprvdDt = @Dt" & KeyWhere,
                                "@Usr", strUsrID, "@Dt", strDtTime, "@Mnu", strMnuID, "@Key", strKey, "@Br", strBrID)
        Return DAComCon.FuncResult("1", arrRes(1))
    End Function

    ''' <summary>
    ''' Removes the waiting entry unapplied: "-1", or "0" when none is waiting.
    ''' </summary>
    Public Function FnReject(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String) As String()
        Return FnDeleteUnAuth(strUnqID, strMnuID, strKey, strBrID)
    End Function

    ''' <summary>
    ''' Removes the entry once it is applied: "-1", or "0" when none is waiting.
    ''' </summary>
    Public Function FnDeleteUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM TT_tUnAuth" & KeyWhere, "@Mnu", strMnuID, "@Key", strKey, "@Br", strBrID)
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' Removes every entry of the menu for the key, whatever its branch: "-1".
    ''' </summary>
    Public Function FnDelUnAuthRecs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strLang As String) As String()
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM TT_tUnAuth WHERE MnuID = @Mnu AND KeyVal = @Key", "@Mnu", strMnuID, "@Key", strKey)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' The transaction forms take the HeaderDetail row of an approval XML (ScrID, BrID, InsGrpID,
    ''' BusnDt, CrtdBy, CrtdDt) and queue under menu ScrID and key "BrID|InsGrpID|BusnDt", the
    ''' business date as yyyy-MM-dd whether the screen passes it so or as dd-MM-yyyy or dd/MM/yyyy.
    ''' </summary>
    Friend Function FnTxnKey(ByVal strXML As String) As DataRow
        Dim drHdr As DataRow = objTdll.FnXMLToDS(strXML).Tables("HeaderDetail").Rows(0)
        Dim dtBusn As Date, strBusnDt As String = CStr(drHdr("BusnDt"))
        If Date.TryParseExact(strBusnDt, {"yyyy-MM-dd", "dd-MM-yyyy", "dd/MM/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtBusn) Then strBusnDt = dtBusn.ToString("yyyy-MM-dd")
        drHdr.Table.Columns.Add("KeyVal", GetType(String))
        drHdr("KeyVal") = drHdr("BrID") & "|" & drHdr("InsGrpID") & "|" & strBusnDt
        Return drHdr
    End Function

    Public Function FnChkApprvTXN(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnChkApprv(strUnqID, FnTxnKey(strXML)("ScrID"))
    End Function

    Public Function FnInsertUnauthTxn(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drKey As DataRow = FnTxnKey(strXML)
        Return FnInsertUnAuth(strUnqID, drKey("ScrID"), drKey("KeyVal"), drKey("BrID"), drKey("KeyVal"), drKey("CrtdBy"), drKey("CrtdDt"), strXML)
    End Function

    Public Function FnApproveTXN(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drKey As DataRow = FnTxnKey(strXML)
        Return FnApprove(strUnqID, drKey("ScrID"), drKey("KeyVal"), drKey("BrID"), drKey("CrtdBy"), drKey("CrtdDt"))
    End Function

    Public Function FnRejectTXN(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drKey As DataRow = FnTxnKey(strXML)
        Return FnReject(strUnqID, drKey("ScrID"), drKey("KeyVal"), drKey("BrID"))
    End Function

    Public Function FnDeleteUnAuthTXN(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drKey As DataRow = FnTxnKey(strXML)
        Return FnDeleteUnAuth(strUnqID, drKey("ScrID"), drKey("KeyVal"), drKey("BrID"))
    End Function

    ''' <summary>
    ''' The queued transaction of entry strPKID: "-1" with its approval XML (the HeaderDetail row:
    ''' OprtnID, InsGrpID, BusnDt, ...), or "0" with an empty HeaderDetail table when there is none.
    ''' </summary>
    Public Function FnGETUnAuthTXN(ByVal strUnqID As String, ByVal strPKID As String) As String()
        Dim arrRes() As String = FnGETUnAuth(strUnqID, strPKID)
        If arrRes(0) <> "-1" Then
            Dim dsNone As New DataSet
            dsNone.Tables.Add("HeaderDetail").Columns.AddRange({New DataColumn("OprtnID"), New DataColumn("InsGrpID"), New DataColumn("BusnDt")})
            Return DAComCon.FuncResult("0", objTdll.FnDSToXML(dsNone))
        End If
        Return DAComCon.FuncResult("-1", objTdll.FnXMLToDS(arrRes(1)).Tables(0).Rows(0)("XMLData"))
    End Function
End Class
End Namespace
