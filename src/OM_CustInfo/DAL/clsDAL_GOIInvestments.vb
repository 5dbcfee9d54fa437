Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' Government of India securities held by the bank: INV_tGOIInvestments keeps one record per
''' account (AcctID, numbered from the sequence GOI) with the security, its dates, units, face
''' value, prices, premium, book value and accrued interest, as the screen's TBLCONTROL row holds
''' them. Approve holds its state: "N" new and waiting for approval, "Y" approved; SendToEdit "Y"
''' while a change of an approved record waits in the approval queue, which holds the changed
''' values until approval writes them. The acts on a stored record (approve, change, reject,
''' delete) answer "1" when done and "-1" when there was no record to act on, as the screen reads
''' them.
''' </summary>
Public Class clsDAL_GOIInvestments
    Inherits clsDAL_InvestBase
    Private Const TableName As String = "INV_tGOIInvestments"
    Private Const KeyWhere As String = " WHERE AcctID = @Acct"
    Private Const DataCols As String = "NameSecurity, DateIssue, DatePurchase, DateMaturity, NoUnits, FaceValue, CostPrice, PurchasePrice, AmountInvestment, Investcat, " &
                                       "PremiumAMT, BookValue, AccruedINT, CredAMT, AcctIntbal, Journalvoc, Interestmod"

    ''' <summary>
    ''' Stores a new investment from the TBLCONTROL row of the screen's DataSet XML, waiting for
    ''' approval, and takes its number in sequence GOI: "-1", or "0" when the account exists.
    ''' </summary>
    Public Function FunINT_sInsGOInvests(ByVal strXML As String, ByVal strUnqID As String, ByVal strAcctID As String) As String()
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere, "@Acct", strAcctID)) > 0 Then Return DAComCon.FuncResult("0")
        Dim drRec As DataRow = objTdll.FnXMLToDS(strXML).Tables("TBLCONTROL").Rows(0)
        FnStamp(drRec, "AcctID", strAcctID, "Approve", "N", "SendToEdit", "Y")
        objTxn.FuncInsertRow(strUnqID, TableName, drRec)
        FnTakeNumber(strUnqID, strAcctID, "", "GOI")
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "-1" when the account is approved and no change of it waits, so that it may be opened for
    ''' a change; else "0".
    ''' </summary>
    Public Function FnWherForModGOIInvest(ByVal strUnqID As String, ByVal strAcctID As String) As String
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere & " AND Approve = 'Y' AND SendToEdit = 'N'", "@Acct", strAcctID)
        Return If(CLng(objCnt) > 0, "-1", "0")
    End Function

    ''' <summary>
    ''' "-1" when the account is approved (a change may wait), so that it may be viewed; else "0".
    ''' </summary>
    Public Function FnWherApprViewGOIInvest(ByVal strUnqID As String, ByVal strAcctID As String) As String
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere & " AND Approve = 'Y'", "@Acct", strAcctID)
        Return If(CLng(objCnt) > 0, "-1", "0")
    End Function

    ''' <summary>
    ''' "-1" with the stored values of the account (the TBLCONTROL fields), "0" when there is none.
    ''' </summary>
    Public Function FuncUPD_selGOInvests(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strAllowOverride As String) As String()
        Return FnSelect(strUnqID, "SELECT AcctID, " & DataCols & ", Approve, SendToEdit FROM " & TableName & KeyWhere, "@Acct", strAcctID)
    End Function

    ''' <summary>
    ''' Marks the approved account as changed; the change itself (strXML, the screen's DataSet
    ''' XML) is queued by the screen and written by the approval.
    ''' </summary>
    Public Function FunCUS_sUPDGOInvest(ByVal strUnqID As String, ByVal strXML As String, ByVal strAcctID As String) As String()
        Return FnActed(objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET SendToEdit = 'Y'" & KeyWhere & " AND Approve = 'Y'", "@Acct", strAcctID))
    End Function

    ''' <summary>
    ''' Approves the account with the values waiting for it in the approval queue of menu strScrID
    ''' (the new record or its change).
    ''' </summary>
    Public Function FnApproveGOIInvest(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strScrID As String) As String()
        Dim objQueued As Object = objTxn.FuncExecScalar(strUnqID, "SELECT XMLData FROM TT_tUnAuth WHERE MnuID = @Mnu AND KeyVal = @Acct", "@Mnu", strScrID, "@Acct", strAcctID)
        If objQueued Is Nothing Then Return FnActed(0)
        Dim drRec As DataRow = objTdll.FnXMLToDS(CStr(objQueued)).Tables("TBLCONTROL").Rows(0)
        FnStamp(drRec, "AcctID", strAcctID, "Approve", "Y", "SendToEdit", "N")
        Return FnActed(objTxn.FuncUpdateRow(strUnqID, TableName, drRec, "AcctID"))
    End Function

    ''' <summary>
    ''' Rejects what waits for the account: a new record is removed, a change is dropped and the
    ''' approved values stay.
    ''' </summary>
    Public Function FnRejectGOIInvest(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strScrID As String) As String()
        Return FnActed(objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere & " AND Approve = 'N'", "@Acct", strAcctID) +
                       objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET SendToEdit = 'N'" & KeyWhere & " AND Approve = 'Y' AND SendToEdit = 'Y'", "@Acct", strAcctID))
    End Function

    ''' <summary>
    ''' Deletes the account's record.
    ''' </summary>
    Public Function FnDeleteGOIInvest(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strScrID As String) As String()
        Return FnActed(objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere, "@Acct", strAcctID))
    End Function
End Class
End Namespace
