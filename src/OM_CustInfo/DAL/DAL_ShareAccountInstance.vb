Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' A customer's share account: CUS_tShrAcctMst keeps one per customer and branch (BrID, CusID),
''' with its product (PrdID) and number (AcctID). Approve holds its state: "N" new and waiting for
''' approval, "Y" approved; SendToEdit "Y" while a change of an approved account waits in the
''' approval queue. An approved version that a change replaces is kept in CUS_tShrAcctMst_H under
''' its HistID. The saves take the screen XML, its CUS_tShrAcctMst row stamped by the screen.
''' </summary>
Public Class DAL_ShareAccountInstance
    Inherits clsDAL_InvestBase
    Private Const TableName As String = "CUS_tShrAcctMst"
    Private Const AcctWhere As String = " WHERE BrID = @Br AND PrdID = @Prd AND AcctID = @Acct"

    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' Copies the customer's approved account into the history before a change replaces it, under
    ''' a HistID above those of the customer master's history.
    ''' </summary>
    Private Sub FnKeepAcctHistory(ByVal strUnqID As String, ByVal drAcct As DataRow)
        Dim objHist As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COALESCE(MAX(HistID), 0) + 1 FROM (SELECT HistID FROM CUS_tCusMst_H UNION ALL SELECT HistID FROM " & TableName & "_H)")
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & TableName & "_H SELECT @H, * FROM " & TableName & CusWhere & " AND Approve = 'Y'",
                                "@H", objHist, "@Br", drAcct("BrID"), "@Cus", drAcct("CusID"))
    End Sub

    ''' <summary>
    ''' Stores the new account of the screen XML as the screen stamped it (approved at once or
    ''' waiting): "-1" with the ERRMSG of the screen XML (the messages the save goes on with); "0"
    ''' with V023 when the number is taken in the branch.
    ''' </summary>
    Public Function FuncCUS_sInsShrAccInst(ByVal strUnqID As String, ByVal strXML As String, ByVal strMultChk As String, ByVal strAllowOverride As String, ByVal strMnuID As String,
                                           ByVal strLang As String, ByVal strOprtn As String, ByVal strBusnDt As String) As String()
        Dim drAcct As DataRow = FnXMLRow(strXML, TableName)
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & " WHERE BrID = @Br AND AcctID = @Acct", "@Br", drAcct("BrID"), "@Acct", drAcct("AcctID"))) > 0 Then
            Return FnMsg("0", "V023", "VALIDATION", "AcctID")
        End If
        objTxn.FuncInsertRow(strUnqID, TableName, drAcct)
        Dim xdScr As New Xml.XmlDocument
        xdScr.LoadXml(strXML)
        Dim xnMsg As Xml.XmlNode = xdScr.SelectSingleNode("//ERRMSG")
        Return DAComCon.FuncResult("-1", If(xnMsg Is Nothing, "", xnMsg.OuterXml))
    End Function

    ''' <summary>
    ''' Acts on the customer's account as the operation strOprtn asks: "A" writes the approved
    ''' values of the screen XML (a replaced approved version goes to the history) and marks the
    ''' account approved; "R" removes a new account and drops a waiting change; "MC" writes the
    ''' change where menu strMnuID needs no approval, else marks the account changed until the
    ''' queued change is approved. "-1", or "0" when there was no account to act on.
    ''' </summary>
    Public Function FuncCUS_sUpdShrAccInst(ByVal strUnqID As String, ByVal strXML As String, ByVal strAllowOverride As String, ByVal strFlag1 As String, ByVal strFlag2 As String,
                                           ByVal strBusnDt As String, ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String) As String()
        Dim drEnt As DataRow = FnXMLRow(strXML, "ENTITY")
        Dim drAcct As DataRow = FnXMLRow(strXML, TableName)
        Dim arrKey() As Object = {"@Br", drAcct("BrID"), "@Cus", drAcct("CusID")}
        Dim intRows As Integer
        If strOprtn = "R" Then
            intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & CusWhere & " AND Approve = 'N'", arrKey) +
                      objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET SendToEdit = 'N'" & CusWhere & " AND Approve = 'Y'", arrKey)
        ElseIf strOprtn = "A" OrElse objUna.FnChkApprv(strUnqID, strMnuID)(0) = "0" Then
            FnKeepAcctHistory(strUnqID, drAcct)
            FnStamp(drAcct, "Approve", "Y", "SendToEdit", "N")
            If strOprtn = "A" Then FnStamp(drAcct, "LstApprvdBy", drEnt("evUsrId"), "LstApprvdDt", drEnt("evDateTime"))
            intRows = objTxn.FuncUpdateRow(strUnqID, TableName, drAcct, "BrID, CusID")
        Else
            intRows = objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET SendToEdit = 'Y', LstModBy = @By, LstModDt = @Dt" & CusWhere & " AND Approve = 'Y'",
                                              arrKey.Concat({"@By", drEnt("evUsrId"), "@Dt", drEnt("evDateTime")}).ToArray())
        End If
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' DataSet XML of the share product's HasRepatriate, PrdShrtDesc and AutoGenPurp, the sequence
    ''' its account numbers come from (ASHR when PrdShrtDesc begins with "A", else BSHR, as the save
    ''' takes them); "" when there is no such product.
    ''' </summary>
    Public Overrides Function FuncCUS_sSelShrMemType(ByVal strUnqID As String, ByVal strPrdID As String) As String
        Return FnFetch(strUnqID, "SELECT HasRepatriate, PrdShrtDesc, " & ShrPurpose & " AS AutoGenPurp FROM SAM_tPrdMst WHERE PrdID = @Prd", "@Prd", strPrdID)(1)
    End Function

    ''' <summary>
    ''' "-1" with the addresses of the account's customer (the address store, PURPOSE "CUS", ID the
    ''' CusID), as grid rows; "0" when there is no such account.
    ''' </summary>
    Public Function FuncCUS_sSelShrAccInst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim objCus As Object = objTxn.FuncExecScalar(strUnqID, "SELECT CusID FROM " & TableName & AcctWhere, "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
        If objCus Is Nothing Then Return DAComCon.FuncResult("0")
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID, "SELECT * FROM SAM_tAddDetl WHERE PURPOSE = 'CUS' AND ID = @Cus", "@Cus", objCus)))
    End Function

    ''' <summary>
    ''' DataSet XML of the replaced version HistID = strPKID; "" when there is none.
    ''' </summary>
    Public Function FuncCus_sSelShrAcctInst_H(ByVal strUnqID As String, ByVal strPKID As String) As String
        Dim arrRes() As String = FnSelect(strUnqID, "SELECT * FROM " & TableName & "_H WHERE CAST(HistID AS TEXT) = @ID", "@ID", strPKID)
        Return If(arrRes(0) = "-1", arrRes(1), "")
    End Function

    ''' <summary>
    ''' "-1" with SendToEdit, LstModBy and LstModDt of the account, "0" when there is none.
    ''' </summary>
    Public Overloads Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Return FnSelect(strUnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM " & TableName & AcctWhere, "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
    End Function

    ''' <summary>
    ''' "-1" with the customer's approved account as table CUS_tShrAcctMst; "0" with P019 when it
    ''' has none.
    ''' </summary>
    Public Function FnViewdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String, ByVal strLang As String) As String()
        Dim dsAcct As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT * FROM " & TableName & CusWhere & " AND Approve = 'Y'", "@Br", strBrID, "@Cus", strCusID)
        If dsAcct.Tables(0).Rows.Count = 0 Then Return FnMsg("0", "P019", "PROCESS")
        dsAcct.Tables(0).TableName = TableName
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsAcct))
    End Function

    ''' <summary>
    ''' "-1" when the account waits for approval as a new record (it may be withdrawn), else "0".
    ''' </summary>
    Public Function FnShrAcctseditChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLang As String) As String
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & AcctWhere & " AND Approve = 'N'", "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
        Return If(CLng(objCnt) > 0, "-1", "0")
    End Function

    ''' <summary>
    ''' Deletes the account and its history when it is the account of the screen XML's customer
    ''' (CusID): "-1", or "0" with P019 when that customer has no such account.
    ''' </summary>
    Public Function FnDelShrAcct(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String,
                                 ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLang As String) As String()
        Dim arrKey() As Object = {"@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID, "@Cus", FnXMLRow(strXML, TableName)("CusID")}
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & "_H" & AcctWhere & " AND CusID = @Cus", arrKey)
        If objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & AcctWhere & " AND CusID = @Cus", arrKey) = 0 Then Return FnMsg("0", "P019", "PROCESS")
        Return DAComCon.FuncResult("-1")
    End Function
End Class
End Namespace
