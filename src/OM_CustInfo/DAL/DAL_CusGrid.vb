Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' A customer's grid (sources of income, expenses, assets and liabilities, ...): one row per branch
''' and customer (BrID, CusID) in the screen's table, the grid kept as its XML text in a column named
''' as the screen's grid column. Approve holds the state as for the customer directors: "N" new and
''' waiting for approval, "M" approved with a change waiting (the change itself waits in the approval
''' queue), "Y" approved. The approved grid a change replaces is kept in the table's _H copy under a
''' new HistID. The account's name, status and edit check come from the director DAL.
''' </summary>
Public MustInherit Class DAL_CusGrid
    Inherits CUS.DAL.clsDAL_CusDirDet
    Private ReadOnly BrTable, CusTable, GridTable, GridCol As String

    ''' <summary>
    ''' The grid of table strTable: the screen XML holds BrID in its table strBrTable, CusId in
    ''' strCusTable and the grid in strGridTable/strGridCol (the stored column has that name too).
    ''' </summary>
    Protected Sub New(ByVal strTable As String, ByVal strBrTable As String, ByVal strCusTable As String, ByVal strGridTable As String, ByVal strGridCol As String)
        MyBase.New(strTable)
        BrTable = strBrTable
        CusTable = strCusTable
        GridTable = strGridTable
        GridCol = strGridCol
    End Sub

    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' strFound with the rows of the grid XML text objGrid as DataSet XML; "0" when it has none.
    ''' </summary>
    Private Function FnGridRows(ByVal objGrid As Object, ByVal strFound As String) As String()
        Dim dsGrid As DataSet = objTdll.FnXMLToDS(Convert.ToString(objGrid))
        If dsGrid.Tables.Count = 0 OrElse dsGrid.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("0")
        Return DAComCon.FuncResult(strFound, objTdll.FnDSToXML(dsGrid))
    End Function

    ''' <summary>
    ''' "-1" with the stored grid rows of the customer (the approved grid while a change waits); "0"
    ''' when there are none.
    ''' </summary>
    Public Overrides Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String()
        Return FnGridRows(objTxn.FuncExecScalar(strUnqID, "SELECT " & GridCol & " FROM " & LinkTable & AcctWhere, "@Br", strBrID, "@Cus", strCusID), "-1")
    End Function

    ''' <summary>
    ''' "1" with the grid rows of the replaced version HistID = strPKID; "0" when there is none.
    ''' </summary>
    Public Overrides Function FnGetHist(ByVal strUnqID As String, ByVal strPKID As String) As String()
        Return FnGridRows(objTxn.FuncExecScalar(strUnqID, "SELECT " & GridCol & " FROM " & LinkTable & "_H WHERE HistID = @ID", "@ID", strPKID), "1")
    End Function

    ''' <summary>
    ''' The screen's BrID, CusId and grid XML text.
    ''' </summary>
    Private Function FnScreen(ByVal strXML As String) As String()
        Return {FnRow(strXML, BrTable)("BrID"), FnRow(strXML, CusTable)("CusId"), FnRow(strXML, GridTable)(GridCol)}
    End Function

    ''' <summary>
    ''' Saves the screen's grid: stored at once (approved) where the menu needs no approval; else a
    ''' new customer's grid is stored waiting (Approve "N") and an approved one is marked as changed
    ''' (Approve "M", its change waits in the queue). "-1", with an ERRMSG (P006) when it waits.
    ''' </summary>
    Protected Function FnSaveGrid(ByVal strUnqID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String) As String()
        Dim arrScr() As String = FnScreen(strXML)
        Dim strState As String = FnSaveState(strUnqID, strXML, arrScr(0), arrScr(1))
        If strState = "Y" Then Return FnApplyGrid(strUnqID, strXML, strLogDt, strUsrID)
        If objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & LinkTable & " SET Approve = @St, SendToEdit = 'Y', LstModBy = @By, LstModDt = @Dt" & AcctWhere,
                                   "@St", strState, "@By", strUsrID, "@Dt", strLogDt, "@Br", arrScr(0), "@Cus", arrScr(1)) = 0 Then
            FnInsGrid(strUnqID, arrScr, "N", strUsrID, strLogDt)
        End If
        Return DAComCon.FuncResult("-1", New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage("", "P006", "PROCESS", objTdll.FNReadResource("P006", FnRow(strXML, "ENTITY")("evUsrBrwLang"), "MSG")))
    End Function

    Private Sub FnInsGrid(ByVal strUnqID As String, ByVal arrScr() As String, ByVal strState As String, ByVal strUsrID As String, ByVal strLogDt As String)
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & LinkTable & " (BrID, CusID, " & GridCol & ", Approve, SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt) VALUES (@Br, @Cus, @G, @St, @Ed, @By, @Dt, @By, @Dt)",
                                "@Br", arrScr(0), "@Cus", arrScr(1), "@G", arrScr(2), "@St", strState, "@Ed", If(strState = "Y", "N", "Y"), "@By", strUsrID, "@Dt", strLogDt)
    End Sub

    ''' <summary>
    ''' Stores the screen's grid as approved; the approved grid it replaces goes to the history.
    ''' </summary>
    Private Function FnApplyGrid(ByVal strUnqID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String) As String()
        Dim arrScr() As String = FnScreen(strXML)
        Dim lngHist As Long = CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COALESCE(MAX(HistID), 0) + 1 FROM " & LinkTable & "_H"))
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & LinkTable & "_H SELECT @H, * FROM " & LinkTable & AcctWhere & " AND Approve IN ('Y', 'M')", "@H", lngHist, "@Br", arrScr(0), "@Cus", arrScr(1))
        If objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & LinkTable & " SET " & GridCol & " = @G, Approve = 'Y', SendToEdit = 'N', LstApprvdBy = @By, LstApprvdDt = @Dt" & AcctWhere,
                                   "@G", arrScr(2), "@By", strUsrID, "@Dt", strLogDt, "@Br", arrScr(0), "@Cus", arrScr(1)) = 0 Then
            FnInsGrid(strUnqID, arrScr, "Y", strUsrID, strLogDt)
        End If
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' strAction "R" (reject) drops what waits: a new customer's grid goes, a changed one is approved
    ''' again as it stands; "0" when nothing waits. Any other action approves the screen's grid.
    ''' </summary>
    Protected Function FnUpdGrid(ByVal strUnqID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal strAction As String) As String()
        If strAction <> "R" Then Return FnApplyGrid(strUnqID, strXML, strLogDt, strUsrID)
        Dim arrScr() As String = FnScreen(strXML)
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & LinkTable & AcctWhere & " AND Approve = 'N'", "@Br", arrScr(0), "@Cus", arrScr(1))
        intRows += objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & LinkTable & " SET Approve = 'Y', SendToEdit = 'N'" & AcctWhere & " AND Approve = 'M'", "@Br", arrScr(0), "@Cus", arrScr(1))
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' Deletes the customer's grid and its history; "0" with an ERRMSG (P019) when none is stored.
    ''' </summary>
    Protected Function FnDelGrid(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String, ByVal strLang As String) As String()
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & LinkTable & "_H" & AcctWhere, "@Br", strBrID, "@Cus", strCusID)
        If objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & LinkTable & AcctWhere, "@Br", strBrID, "@Cus", strCusID) = 0 Then
            Return DAComCon.FuncResult("0", New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage("", "P019", "PROCESS", objTdll.FNReadResource("P019", strLang, "MSG")))
        End If
        Return DAComCon.FuncResult("-1")
    End Function
End Class
End Namespace
