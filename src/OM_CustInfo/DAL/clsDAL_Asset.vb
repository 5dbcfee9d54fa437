Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The transfer of an asset account to another branch under a new account number (OM_Asset). The
''' new account is stored in the purchase store at the branch it goes to (BrID), numbered in that
''' branch, with the branch and account it came from (TrfFromBrID, TrfFromAcctID); the screen finds it
''' by the branch it came from and its new number (the latest such transfer). It waits for approval
''' like a new purchase; its approval opens it and marks the account it came from transferred
''' (AcctStat "T"). The save members take the screen's fields one by one after their named arguments
''' (arrFields); the values are those of the screen XML they carry.
''' </summary>
Public Class clsDAL_Asset
    Inherits clsDAL_PurchaseStore

    Public Sub New()
        MyBase.New("TrfFromBrID")
    End Sub

    ''' <summary>
    ''' The account to transfer, strAcctID of branch strBrID (see FnSelAccount).
    ''' </summary>
    Public Function FuncFAM_sSelRenewalDetails(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Object) As String()
        Return FnSelAccount(strUnqID, "BrID", strBrID, strPrdID, strAcctID)
    End Function

    ''' <summary>
    ''' Stores the transfer of the screen's AccountID, an open account of branch strBrID, as new
    ''' account strNewAcctID of the branch the last field names (TransferBrID), waiting for approval:
    ''' "-1" with P006; "0" with V025 when strBrID has no such open account, with V023 when that
    ''' branch has the new account already.
    ''' </summary>
    Public Function FuncFAM_sConPurchase(ByVal strUnqID As String, ByVal strBrID As String, ByVal strXML As String, ByVal strPrdID As String, ByVal strNewAcctID As String, ByVal ParamArray arrFields() As Object) As String()
        Dim strFromAcct As String = FnXMLRow(strXML, "TBLCONTROL")("AccountID")
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & " WHERE BrID = @Br AND PrdID = @Prd AND AccountID = @Acct AND AcctStat = 'A'",
                                     "@Br", strBrID, "@Prd", strPrdID, "@Acct", strFromAcct)) = 0 Then Return FnMsgAnswer("0", "V025", "Account " & strFromAcct)
        Return FnNewAccount(strUnqID, strXML, arrFields(arrFields.Length - 1), strPrdID, strNewAcctID, "TrfFromBrID", strBrID, "TrfFromAcctID", strFromAcct)
    End Function

    ''' <summary>
    ''' A change of the transfer (the screen XML is the last field but one): "-1" when it is made,
    ''' "0" when there is no such transfer.
    ''' </summary>
    Public Function FuncFAM_sMODUPDPurchase(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strNewAcctID As String, ByVal ParamArray arrFields() As Object) As String()
        Return DAComCon.FuncResult(If(FnChange(strUnqID, arrFields(arrFields.Length - 2), strBrID, strPrdID, strNewAcctID), "-1", "0"))
    End Function

    ''' <summary>
    ''' Approves the transfer that waits: the new account opens and account strFromAcct of strBrID is
    ''' marked transferred (a change that waits is written). "-1", or "0" when nothing waits.
    ''' </summary>
    Public Function FuncFAM_sPurchaseAPP_transfer(ByVal strUnqID As String, ByVal strXML As String, ByVal strFromAcct As String, ByVal strBrID As String, ByVal strTransferBrID As String,
                                                  ByVal strPrdID As String, ByVal strNewAcctID As String, ByVal ParamArray arrFields() As Object) As String()
        Dim strState As String = FnApproveAccount(strUnqID, strXML, strBrID, strPrdID, strNewAcctID)
        If strState Is Nothing Then Return DAComCon.FuncResult("0")
        If strState = "N" Then
            objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET AcctStat = 'T' WHERE BrID = @Br AND PrdID = @Prd AND AccountID = @Acct",
                                    "@Br", strBrID, "@Prd", strPrdID, "@Acct", strFromAcct)
        End If
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Rejects what waits (a new transfer is dropped, a change left unmade): "1" when done, "-1"
    ''' when nothing waits (the screen reads "-1" as failed).
    ''' </summary>
    Public Function FuncFAM_sPurchaseAPP_RejectTransferAC(ByVal strUnqID As String, ByVal strXML As String, ByVal strFromAcct As String, ByVal strBrID As String, ByVal strTransferBrID As String,
                                                          ByVal strPrdID As String, ByVal strNewAcctID As String, ByVal ParamArray arrFields() As Object) As String()
        Return DAComCon.FuncResult(If(FnRejectAccount(strUnqID, strBrID, strPrdID, strNewAcctID), "1", "-1"))
    End Function
End Class
End Namespace
