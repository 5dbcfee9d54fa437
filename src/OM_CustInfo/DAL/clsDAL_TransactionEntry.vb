Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' Investment transactions: INV_tTransaction keeps one per account (AcctID, numbered from the
''' sequence TRANS) with the security, its book value, the interest amount, the interest account
''' and the amount per unit, as the screen's TBLCONTROL row holds them. The screen saves them
''' without approval.
''' </summary>
Public Class clsDAL_TransactionEntry
    Inherits clsDAL_InvestBase
    Private Const TableName As String = "INV_tTransaction"
    Private Const KeyWhere As String = " WHERE AcctID = @Acct"

    ''' <summary>
    ''' Stores the transaction of the TBLCONTROL row of the screen's DataSet XML and takes its
    ''' number in sequence TRANS: "-1", or "0" when the account has one already.
    ''' </summary>
    Public Function FunINT_sInsTransaction(ByVal strXML As String, ByVal strUnqID As String) As String()
        Dim drRec As DataRow = objTdll.FnXMLToDS(strXML).Tables("TBLCONTROL").Rows(0)
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere, "@Acct", drRec("AcctID"))) > 0 Then Return DAComCon.FuncResult("0")
        objTxn.FuncInsertRow(strUnqID, TableName, drRec)
        FnTakeNumber(strUnqID, drRec("AcctID"), "", "TRANS")
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Writes the values of the TBLCONTROL row to the account's transaction, its security as
    ''' strSecurity: "-1", or "0" when the account has none.
    ''' </summary>
    Public Function FunCUS_sUPDTranction(ByVal strUnqID As String, ByVal strXML As String, ByVal strSecurity As String) As String()
        Dim drRec As DataRow = objTdll.FnXMLToDS(strXML).Tables("TBLCONTROL").Rows(0)
        FnStamp(drRec, "Security", strSecurity)
        Return DAComCon.FuncResult(If(objTxn.FuncUpdateRow(strUnqID, TableName, drRec, "AcctID") > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' "-1" with the account's transaction (AcctID, Security, BookValue, IntrestAmount,
    ''' InterestAcc, Perunit), "0" when it has none.
    ''' </summary>
    Public Function FuncUPD_selTranction(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strAllowOverride As String) As String()
        Return FnSelect(strUnqID, "SELECT AcctID, Security, BookValue, IntrestAmount, InterestAcc, Perunit FROM " & TableName & KeyWhere, "@Acct", strAcctID)
    End Function

    ''' <summary>
    ''' "-1" with the security and book value of account strAcctID's transaction whose security is
    ''' strSecurity, "0" when there is none.
    ''' </summary>
    Public Overrides Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strSecurity As String) As String()
        Return FnSelect(strUnqID, "SELECT Security, BookValue FROM " & TableName & KeyWhere & " AND Security = @Sec", "@Acct", strAcctID, "@Sec", strSecurity)
    End Function
End Class
End Namespace
