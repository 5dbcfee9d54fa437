Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.DAL
''' <summary>
''' The directors of a customer account: SAM_tDirectorDetl holds each director once (DirectorID),
''' SAM_tCustDirectorAcctLink links the directors to the account (BrID, CusID). Approve holds the
''' state of a row: "N" new and waiting for approval, "M" approved with a change waiting, "Y"
''' approved. The links of an approved version that a change replaces are kept in
''' SAM_tCustDirectorAcctLink_H, one HistID for each change. The screen's director grid comes as
''' XML text in TBLCONTROL/GrdDirDetl_GrdXml (ITEMDET rows: DirectorID, DirCustID, DirLName, Exist
''' "N" for a director not yet stored). The calls answer "-1" for done, "0" for not.
''' </summary>
Public Class clsDAL_CusDirDet
    Protected ReadOnly objTxn As New DAComCon
    Protected ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private ReadOnly objUna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Protected ReadOnly LinkTable As String
    Private Const DirTable As String = "SAM_tDirectorDetl"
    Protected Const AcctWhere As String = " WHERE BrID = @Br AND CusID = @Cus"
    Private ReadOnly AcctDirectors As String
    Private _ScrXmlSchema As String

    Public Sub New()
        Me.New("SAM_tCustDirectorAcctLink")
    End Sub

    ''' <summary>
    ''' The calls on strTable, a table keyed by BrID and CusID with Approve, SendToEdit, LstModBy and
    ''' LstModDt, and its history strTable_H.
    ''' </summary>
    Protected Sub New(ByVal strTable As String)
        LinkTable = strTable
        AcctDirectors = " AND DirectorID IN (SELECT DirectorID FROM " & LinkTable & AcctWhere & ")"
    End Sub

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    Protected Function FnRow(ByVal strXML As String, ByVal strTable As String) As DataRow
        Return objTdll.FnXMLTableToDS(strXML, strTable).Tables(0).Rows(0)
    End Function

    ''' <summary>
    ''' The rows of the director grid of the screen XML.
    ''' </summary>
    Private Function FnGrid(ByVal strXML As String) As DataTable
        Return objTdll.FnXMLToDS(FnRow(strXML, "TBLCONTROL")("GrdDirDetl_GrdXml")).Tables(0)
    End Function

    ''' <summary>
    ''' "-1" with the rows of a select as DataSet XML, "0" when it found none.
    ''' </summary>
    Private Function FnFetch(ByVal strUnqID As String, ByVal strSQL As String, ByVal strBrID As String, ByVal strCusID As String) As String()
        Dim dsSel As DataSet = objTxn.FuncGetDataSet(strUnqID, strSQL, "@Br", strBrID, "@Cus", strCusID)
        If dsSel.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("0")
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsSel))
    End Function

    ''' <summary>
    ''' The state the rows of a save take: "Y" where the menu (evMnuId) needs no approval, else "M"
    ''' when the account was approved before, "N" when it is new.
    ''' </summary>
    Protected Function FnSaveState(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strCusID As String) As String
        If objUna.FnChkApprv(strUnqID, FnRow(strXML, "ENTITY")("evMnuId"))(0) = "0" Then Return "Y"
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT (SELECT COUNT(*) FROM " & LinkTable & AcctWhere & " AND Approve IN ('Y', 'M')) + (SELECT COUNT(*) FROM " & LinkTable & "_H" & AcctWhere & ")",
                                                     "@Br", strBrID, "@Cus", strCusID)
        Return If(CLng(objCnt) > 0, "M", "N")
    End Function

    ''' <summary>
    ''' The branch's name (BrName) and the customer's (CustomerName, "" when the customer is not in
    ''' the customer master); "0" for an unknown branch.
    ''' </summary>
    Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String()
        Return FnFetch(strUnqID, "SELECT b.BrName, COALESCE(c.MemLName, '') AS CustomerName FROM SAM_tBrMst b LEFT JOIN CUS_tCusMst c ON c.BrID = b.BrID AND c.CusID = @Cus WHERE b.BrID = @Br", strBrID, strCusID)
    End Function

    ''' <summary>
    ''' SendToEdit, LstModBy and LstModDt of the account's links.
    ''' </summary>
    Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String()
        Return FnFetch(strUnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM " & LinkTable & AcctWhere & " LIMIT 1", strBrID, strCusID)
    End Function

    ''' <summary>
    ''' The account's directors, as rows of the director grid.
    ''' </summary>
    Public Overridable Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String()
        Return FnFetch(strUnqID, "SELECT l.DirectorID, COALESCE(d.DirCustID, '') AS DirCustID, COALESCE(d.DirLName, '') AS DirLName, 'Y' AS Exist, 'U' AS GrdRecStatus FROM " & LinkTable &
                       " l LEFT JOIN " & DirTable & " d ON d.DirectorID = l.DirectorID WHERE l.BrID = @Br AND l.CusID = @Cus ORDER BY l.DirectorID", strBrID, strCusID)
    End Function

    ''' <summary>
    ''' "1" with the directors of the replaced version HistID = strPKID as grid rows; "0" when there is
    ''' none.
    ''' </summary>
    Public Overridable Function FnGetHist(ByVal strUnqID As String, ByVal strPKID As String) As String()
        Dim dsHist As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT h.DirectorID, COALESCE(d.DirCustID, '') AS DirCustID, COALESCE(d.DirLName, '') AS DirLName, 'Y' AS Exist, 'U' AS GrdRecStatus FROM " & LinkTable &
                                                      "_H h LEFT JOIN " & DirTable & " d ON d.DirectorID = h.DirectorID WHERE h.HistID = @ID ORDER BY h.DirectorID", "@ID", strPKID)
        If dsHist.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("0")
        Return DAComCon.FuncResult("1", objTdll.FnDSToXML(dsHist))
    End Function

    ''' <summary>
    ''' Stores the grid's directors that are not stored yet (Exist "N"), in the state of the save.
    ''' (1) is the ERRMSG the screen goes on with.
    ''' </summary>
    Public Function FnInsertDirDet(ByVal strUnqID As String, ByVal strScrID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String,
                                   ByVal strInsOprtn As String, ByVal strDelFlg As String, ByVal strAllowOverride As String) As String()
        Dim drAcct As DataRow = FnRow(strXML, LinkTable)
        Dim strState As String = FnSaveState(strUnqID, strXML, drAcct("BrID"), drAcct("CusID"))
        Dim dtGrid As DataTable = FnGrid(strXML)
        For Each strCol As String In {"Approve", "SendToEdit", "CrtdBy", "CrtdDt"}
            If Not dtGrid.Columns.Contains(strCol) Then dtGrid.Columns.Add(strCol, GetType(String))
        Next
        For Each drDir As DataRow In dtGrid.Rows
            If Convert.ToString(drDir("Exist")) <> "N" Then Continue For
            If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & DirTable & " WHERE DirectorID = @ID", "@ID", drDir("DirectorID"))) > 0 Then Continue For
            drDir("Approve") = If(strState = "Y", "Y", "N")
            drDir("SendToEdit") = If(strState = "Y", "N", "Y")
            drDir("CrtdBy") = strUsrID
            drDir("CrtdDt") = strLogDt
            objTxn.FuncInsertRow(strUnqID, DirTable, drDir)
        Next
        Return DAComCon.FuncResult("-1", "")
    End Function

    ''' <summary>
    ''' Links the grid's directors to the account, in the state of the save.
    ''' </summary>
    Public Function FnInsDirLnk(ByVal strUnqID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String,
                                ByVal strInsOprtn As String, ByVal strDelFlg As String, ByVal strAllowOverride As String) As String()
        Dim drAcct As DataRow = FnRow(strXML, LinkTable)
        Dim strState As String = FnSaveState(strUnqID, strXML, drAcct("BrID"), drAcct("CusID"))
        For Each drDir As DataRow In FnGrid(strXML).Rows
            objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & LinkTable & " (BrID, CusID, DirectorID, Approve, SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt) VALUES (@Br, @Cus, @ID, @St, @Ed, @By, @Dt, @By, @Dt)",
                                    "@Br", drAcct("BrID"), "@Cus", drAcct("CusID"), "@ID", drDir("DirectorID"), "@St", strState, "@Ed", If(strState = "Y", "N", "Y"), "@By", strUsrID, "@Dt", strLogDt)
        Next
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Removes the account's links before a change writes them anew; the approved ones go to the
    ''' history under a new HistID of the address store's sequence.
    ''' </summary>
    Public Function FnDelDirLnk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String()
        Dim lngHist As Long = WELNONOFRW.FRW.TTParty.DAL_Address.FnNextHistID(strUnqID, LinkTable & "_H")
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & LinkTable & "_H SELECT @H, * FROM " & LinkTable & AcctWhere & " AND Approve = 'Y'", "@H", lngHist, "@Br", strBrID, "@Cus", strCusID)
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & LinkTable & AcctWhere, "@Br", strBrID, "@Cus", strCusID)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' strAction "R" (reject) removes the new directors of the account's waiting links; any other
    ''' approves them.
    ''' </summary>
    Public Function FnUpdDirDetl(ByVal strScrID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String,
                                 ByVal strAction As String, ByVal intRecFound As Integer) As String()
        Dim drAcct As DataRow = FnRow(strXML, LinkTable)
        If strAction = "R" Then
            objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & DirTable & " WHERE Approve = 'N'" & AcctDirectors, "@Br", drAcct("BrID"), "@Cus", drAcct("CusID"))
        Else
            objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & DirTable & " SET Approve = 'Y', SendToEdit = 'N' WHERE Approve = 'N'" & AcctDirectors, "@Br", drAcct("BrID"), "@Cus", drAcct("CusID"))
        End If
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' strAction "R" (reject) drops the account's waiting links: new ones go, a waiting change gives
    ''' way to the last approved links in the history. Any other action approves them. "0" when no
    ''' link waits.
    ''' </summary>
    Public Function FnUpdDirLnk(ByVal strScrID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String,
                                ByVal strAction As String, ByVal intRecFound As Integer) As String()
        Dim drAcct As DataRow = FnRow(strXML, LinkTable)
        Dim intRows As Integer
        If strAction = "R" Then
            intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & LinkTable & AcctWhere & " AND Approve = 'N'", "@Br", drAcct("BrID"), "@Cus", drAcct("CusID"))
            Dim intChanged As Integer = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & LinkTable & AcctWhere & " AND Approve = 'M'", "@Br", drAcct("BrID"), "@Cus", drAcct("CusID"))
            If intChanged > 0 Then
                objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & LinkTable & " SELECT BrID, CusID, DirectorID, Approve, SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt FROM " & LinkTable & "_H" &
                                        AcctWhere & " AND HistID = (SELECT MAX(HistID) FROM " & LinkTable & "_H" & AcctWhere & ")", "@Br", drAcct("BrID"), "@Cus", drAcct("CusID"))
            End If
            intRows += intChanged
        Else
            intRows = objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & LinkTable & " SET Approve = 'Y', SendToEdit = 'N', LstApprvdBy = @By, LstApprvdDt = @Dt" & AcctWhere & " AND Approve IN ('N', 'M')",
                                              "@By", strUsrID, "@Dt", strLogDt, "@Br", drAcct("BrID"), "@Cus", drAcct("CusID"))
        End If
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' "-1" when the account's links were never approved (all waiting as new), else "0".
    ''' </summary>
    Public Function FnDirDetlAppChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & LinkTable & AcctWhere & " AND Approve = 'N'", "@Br", strBrID, "@Cus", strCusID)
        Return If(CLng(objCnt) > 0, "-1", "0")
    End Function

    ''' <summary>
    ''' "-1" when the account's links are open for editing (SendToEdit "Y") and were never approved,
    ''' else "0": an approved account, even with a change waiting, is not deleted.
    ''' </summary>
    Public Function FnDirDtlseditChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & LinkTable & AcctWhere & " AND SendToEdit = 'Y' AND Approve = 'N'", "@Br", strBrID, "@Cus", strCusID)
        Return If(CLng(objCnt) > 0, "-1", "0")
    End Function

    ''' <summary>
    ''' Deletes the account's director record: its links, their history and the directors that were
    ''' never approved. "0" with an ERRMSG when the account has no links.
    ''' </summary>
    Public Function FnDelDirDtl(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strCusID As String, ByVal strLang As String) As String()
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & DirTable & " WHERE Approve = 'N'" & AcctDirectors, "@Br", strBrID, "@Cus", strCusID)
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & LinkTable & "_H" & AcctWhere, "@Br", strBrID, "@Cus", strCusID)
        If objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & LinkTable & AcctWhere, "@Br", strBrID, "@Cus", strCusID) = 0 Then
            Return DAComCon.FuncResult("0", objXMLMsg.FuncAppendMessage("", "P019", "PROCESS", objTdll.FNReadResource("P019", strLang, "MSG")))
        End If
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' The stored director strDirectorID: "-1" with msg "1", DirCustID and DirLName; "0" with no
    ''' tables when there is none.
    ''' </summary>
    Public Function FnfetchDirDetl(ByVal strUnqID As String, ByVal strDirectorID As String, ByVal strBrID As String) As String()
        Dim dsDir As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT '1' AS msg, DirCustID, DirLName FROM " & DirTable & " WHERE DirectorID = @ID", "@ID", strDirectorID)
        If dsDir.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("0", "")
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsDir))
    End Function

    ''' <summary>
    ''' Customer strCusID as a new director: one row whose msg is "-1" (with MemLName) for a customer
    ''' who is no director yet, "1" for one who is, "0" when the customer master has no such customer.
    ''' </summary>
    Public Function FnFetchCusdet(ByVal strUnqID As String, ByVal strCusID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID,
            "SELECT CASE WHEN c.CusID IS NULL THEN '0' WHEN EXISTS (SELECT 1 FROM " & DirTable & " d WHERE d.DirectorID = @ID OR d.DirCustID = @ID) THEN '1' ELSE '-1' END AS msg, " &
            "COALESCE(c.MemLName, '') AS MemLName FROM (SELECT 1) LEFT JOIN CUS_tCusMst c ON c.CusID = @ID", "@ID", strCusID)))
    End Function
End Class
End Namespace
