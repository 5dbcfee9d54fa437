Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The purchase store: asset accounts in FAM_tMasterCreation, one per branch (BrID), product (PrdID)
''' and account number (AccountID). Approve: "N" new and waiting for approval, "M" approved with a
''' change waiting, "Y" approved; AcctStat: "O" waiting, "A" approved and open, "T" transferred to
''' another branch. A class finds an account by product, number and the branch column it names
''' (BrID, or TrfFromBrID: the branch it was transferred from). The values of a save are those of the
''' TBLCONTROL row of the screen XML, which the screens also pass one by one; InsuranceCompanyValue is
''' stored as InsuCompaValue, OldAcctLink as AddAcct. User and time come from the entity (evUsrId,
''' evDateTime).
''' </summary>
Public MustInherit Class clsDAL_PurchaseStore
    Inherits clsDAL_FAMBase
    Protected Const TableName As String = "FAM_tMasterCreation"
    Private ReadOnly BrCol As String
    Private ReadOnly AcctWhere As String

    Protected Sub New(ByVal strBrCol As String)
        BrCol = strBrCol
        AcctWhere = " WHERE rowid = (SELECT MAX(rowid) FROM " & TableName & " WHERE " & strBrCol & " = @Br AND PrdID = @Prd AND AccountID = @Acct)"
    End Sub

    ''' <summary>
    ''' The account of the branch column strCol: all its columns, and OldAcctLink (AddAcct); "0"
    ''' when it is not stored.
    ''' </summary>
    Protected Function FnSelAccount(ByVal strUnqID As String, ByVal strCol As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Return FnSelect(strUnqID, "SELECT *, AddAcct AS OldAcctLink FROM " & TableName & " WHERE " & strCol & " = @Br AND PrdID = @Prd AND AccountID = @Acct ORDER BY rowid DESC",
                          "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
    End Function

    ''' <summary>
    ''' The stored account (see FnSelAccount).
    ''' </summary>
    Public Function FuncFAM_sSELPurchase(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Object) As String()
        Return FnSelAccount(strUnqID, BrCol, strBrID, strPrdID, strAcctID)
    End Function

    ''' <summary>
    ''' The stored account, read by delete for its Approve.
    ''' </summary>
    Public Function FuncFAM_sSELPurchase1(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Object) As String()
        Return FuncFAM_sSELPurchase(strUnqID, strBrID, strPrdID, strAcctID, AllowOverride)
    End Function

    ''' <summary>
    ''' Withdraws a new account that still waits for approval: "1" when it is removed, "-1" when
    ''' there is none (the screens read "-1" as failed).
    ''' </summary>
    Public Function FnDeleteVendor(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & AcctWhere & " AND Approve = 'N'", "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
        Return DAComCon.FuncResult(If(intRows > 0, "1", "-1"))
    End Function

    ''' <summary>
    ''' The screen's values (its TBLCONTROL row, columns named as stored, without the key columns),
    ''' with the column and value pairs of arrSet.
    ''' </summary>
    Private Function FnValues(ByVal strXML As String, ByVal ParamArray arrSet() As Object) As DataRow
        Dim drVal As DataRow = FnXMLRow(strXML, "TBLCONTROL")
        Dim dtVal As DataTable = drVal.Table
        For Each strCol As String In {"BrID", "PrdID", "AccountID"}
            If dtVal.Columns.Contains(strCol) Then dtVal.Columns.Remove(strCol)
        Next
        If dtVal.Columns.Contains("InsuranceCompanyValue") Then dtVal.Columns("InsuranceCompanyValue").ColumnName = "InsuCompaValue"
        If dtVal.Columns.Contains("OldAcctLink") Then dtVal.Columns("OldAcctLink").ColumnName = "AddAcct"
        For i As Integer = 0 To arrSet.Length - 2 Step 2
            If Not dtVal.Columns.Contains(arrSet(i)) Then dtVal.Columns.Add(arrSet(i), GetType(String))
            drVal(arrSet(i)) = arrSet(i + 1)
        Next
        Return drVal
    End Function

    ''' <summary>
    ''' Stores a new account waiting for approval in branch strBrID, with the column and value pairs
    ''' of arrSet, and takes its number from the sequence of product strPrdID in that branch when it
    ''' is the next one or later: "-1" with P006; "0" with V023 when the branch has the account already.
    ''' </summary>
    Protected Function FnNewAccount(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal ParamArray arrSet() As Object) As String()
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & " WHERE BrID = @Br AND PrdID = @Prd AND AccountID = @Acct",
                                     "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)) > 0 Then Return FnMsgAnswer("0", "V023", "Account " & strAcctID)
        Dim drEnt As DataRow = FnXMLRow(strXML, "ENTITY")
        Dim drVal As DataRow = FnValues(strXML, arrSet.Concat({"BrID", strBrID, "PrdID", strPrdID, "AccountID", strAcctID, "Approve", "N", "AcctStat", "O",
                                                                "CrtdBy", drEnt("evUsrId"), "CrtdDt", drEnt("evDateTime")}).ToArray())
        objTxn.FuncInsertRow(strUnqID, TableName, drVal)
        Dim objSeq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Dim lngAcct As Long
        If Long.TryParse(strAcctID, lngAcct) AndAlso lngAcct >= CLng(objTdll.FnXMLToDS(objSeq.GetNextValue(strUnqID, strPrdID, strBrID)).Tables(0).Rows(0)("Value")) Then
            objSeq.SetNextValue(strUnqID, strAcctID, strPrdID, "", strBrID)
        End If
        Return FnMsgAnswer("-1", "P006")
    End Function

    ''' <summary>
    ''' The Approve of the account, Nothing when it is not stored.
    ''' </summary>
    Private Function FnState(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As Object
        Return objTxn.FuncExecScalar(strUnqID, "SELECT Approve FROM " & TableName & AcctWhere, "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
    End Function

    ''' <summary>
    ''' Writes the screen's values into the account, stamped by the request's user and time.
    ''' </summary>
    Private Sub FnWrite(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String)
        Dim drEnt As DataRow = FnXMLRow(strXML, "ENTITY")
        objTxn.FuncUpdateRow(strUnqID, TableName, FnValues(strXML, "BrID", objTxn.FuncExecScalar(strUnqID, "SELECT BrID FROM " & TableName & AcctWhere, "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID),
                                                           "PrdID", strPrdID, "AccountID", strAcctID, "LstModBy", drEnt("evUsrId"), "LstModDt", drEnt("evDateTime")), "BrID,PrdID,AccountID")
    End Sub

    ''' <summary>
    ''' A change: a new account still waiting takes the screen's values at once; an approved one is
    ''' marked as having a change waiting ("M"), whose values its approval writes. False when the
    ''' account is not stored.
    ''' </summary>
    Protected Function FnChange(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As Boolean
        Dim objState As Object = FnState(strUnqID, strBrID, strPrdID, strAcctID)
        If objState Is Nothing Then Return False
        If CStr(objState) = "N" Then
            FnWrite(strUnqID, strXML, strBrID, strPrdID, strAcctID)
        Else
            objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = 'M'" & AcctWhere, "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Approves what waits: a new account becomes open ("A"); a change writes the screen's values.
    ''' The state that waited ("N" or "M"), Nothing when nothing waits.
    ''' </summary>
    Protected Function FnApproveAccount(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
        Dim objState As Object = FnState(strUnqID, strBrID, strPrdID, strAcctID)
        If objState Is Nothing OrElse CStr(objState) = "Y" Then Return Nothing
        If CStr(objState) = "M" Then FnWrite(strUnqID, strXML, strBrID, strPrdID, strAcctID)
        Dim drEnt As DataRow = FnXMLRow(strXML, "ENTITY")
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = 'Y', AcctStat = 'A', LstApprvdBy = @Usr, LstApprvdDt = @Dt" & AcctWhere,
                                "@Usr", drEnt("evUsrId"), "@Dt", drEnt("evDateTime"), "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
        Return CStr(objState)
    End Function

    ''' <summary>
    ''' Rejects what waits: a new account is dropped, an approved one keeps its values. False when
    ''' nothing waits.
    ''' </summary>
    Protected Function FnRejectAccount(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As Boolean
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & AcctWhere & " AND Approve = 'N'", "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
        intRows += objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = 'Y'" & AcctWhere & " AND Approve = 'M'", "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
        Return intRows > 0
    End Function
End Class
End Namespace
