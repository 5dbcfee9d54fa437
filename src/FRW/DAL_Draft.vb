Imports TTDataAccess.FRW.TTDataAccess

Namespace Global.WELNONOFRW.FRW.TTDraft
''' <summary>
''' Screens saved unfinished, kept in TT_tDraft under their HDU_PK_ID until they are sent on or
''' removed. Each method runs on the screen's connection and answers "-1" for done, "0" for not.
''' </summary>
Public Class DAL_Draft
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' Saves a draft: "-1" with its new HDU_PK_ID.
    ''' </summary>
    Public Function FnInsertDraft(ByVal strUnqID As String, ByVal strScrID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strDispFld As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO TT_tDraft (ScrID, KeyVal, BrID, DispFld, XMLData, CrtdBy, CrtdDt) VALUES (@Scr, @Key, @Br, @Disp, @XML, @Usr, @Dt)",
                                "@Scr", strScrID, "@Key", strKey, "@Br", strBrID, "@Disp", strDispFld, "@XML", strXML, "@Usr", strUsrID, "@Dt", strDtTime)
        Return DAComCon.FuncResult("-1", CStr(objTxn.FuncExecScalar(strUnqID, "SELECT last_insert_rowid()")))
    End Function

    Public Function FnUpdateDraft(ByVal strUnqID As String, ByVal strPKID As String, ByVal strDispFld As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "UPDATE TT_tDraft SET DispFld = @Disp, XMLData = @XML, CrtdBy = @Usr, CrtdDt = @Dt WHERE HDU_PK_ID = @PK",
                                                         "@Disp", strDispFld, "@XML", strXML, "@Usr", strUsrID, "@Dt", strDtTime, "@PK", strPKID)
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' "-1" with DataSet XML whose first cell is the draft's screen XML; "0" with no rows when there
    ''' is none.
    ''' </summary>
    Public Function FnGetDraft(ByVal strUnqID As String, ByVal strPKID As String) As String()
        Dim dsDraft As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT XMLData, ScrID, KeyVal, BrID FROM TT_tDraft WHERE HDU_PK_ID = @PK", "@PK", strPKID)
        Return DAComCon.FuncResult(If(dsDraft.Tables(0).Rows.Count > 0, "-1", "0"), objTdll.FnDSToXML(dsDraft))
    End Function

    Public Function FnDeleteDraft(ByVal strUnqID As String, ByVal strPKID As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM TT_tDraft WHERE HDU_PK_ID = @PK", "@PK", strPKID)
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function
End Class
End Namespace
