Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_WELNONO
''' <summary>
''' Data shared by all screens: the items of the drop-down lists, and the record status that a
''' screen shows beside a record.
''' </summary>
Public Class clsWELNONO
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private ReadOnly objGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private strConn As String

    ''' <summary>
    ''' Reads the connection string, for the calls made before a screen opens its connection.
    ''' </summary>
    Public Function FuncInitComp() As Boolean
        strConn = New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr()
        Return True
    End Function

    ''' <summary>
    ''' The lists read from a master by the criteria the screen passes: LCharge, the charges product
    ''' @P_PrdID takes (every charge for "Manual", the charges chosen by hand).
    ''' </summary>
    Private Shared ReadOnly MasterLists As New Dictionary(Of String, String) From {
        {"LCharge", "SELECT ChargeID AS ItemValue, ChargeDescr AS ItemText FROM SAM_tChargeMst WHERE @P_PrdID = 'Manual' OR ChargeID IN (SELECT ChargeID FROM SAM_tPrdCharges WHERE PrdID = @P_PrdID) ORDER BY ChargeID"}}

    ''' <summary>
    ''' The items of list strPurpose (ItemValue, ItemText), in their order: from its master for the lists
    ''' of MasterLists (criteria names in colParam, their values in colParent), else from TT_tListItem.
    ''' It runs on the connection open under strUnqID, or on one of its own.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strUnqID As String, ByVal strPurpose As String, ByVal colParent As Collection, ByVal colParam As Collection) As DataSet
        Dim blnOwn As Boolean = Not objTxn.FuncIsOpen(strUnqID)
        Try
            If blnOwn Then objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim dsList As DataSet
            If MasterLists.ContainsKey(strPurpose) Then
                Dim lstParam As New List(Of Object)
                For i As Integer = 1 To colParam.Count
                    lstParam.Add(colParam(i))
                    lstParam.Add(colParent(i))
                Next
                dsList = objTxn.FuncGetDataSet(strUnqID, MasterLists(strPurpose), lstParam.ToArray())
            Else
                dsList = objTxn.FuncGetDataSet(strUnqID, "SELECT ItemValue, ItemText FROM TT_tListItem WHERE Purpose = @Pur ORDER BY SlNo", "@Pur", strPurpose)
            End If
            dsList.Tables(0).TableName = strPurpose
            Return dsList
        Finally
            If blnOwn Then objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Sets the entity EVRECSTATUS: "U" while a change to the record strKey of the branch waits
    ''' for approval on the screen's own menu (strMnuID, or the request's evMnuId where the screen
    ''' passes its screen id), "A" when none does. The two flags are passed on by the screens and not read.
    ''' </summary>
    Public Function FnReturnRecStatusEnt(ByVal strUnqID As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strKey As String, ByRef Coln() As Collection, ByVal strOprtn As String, ByVal strBrID As String, Optional ByVal strFlag1 As String = "", Optional ByVal strFlag2 As String = "") As Boolean
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID IN (@Mnu, @ReqMnu) AND KeyVal = @Key AND BrID = @Br", "@Mnu", strMnuID,
                                             "@ReqMnu", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnRequestValue("ENTITY", "evMnuId"), "@Key", strKey, "@Br", strBrID)
        Return objGen.FnChngEntColValues(Coln, "EVRECSTATUS", If(CLng(objCnt) > 0, "U", "A"))
    End Function

    ''' <summary>
    ''' The same for a transaction, named by the HeaderDetail row of its approval XML, on the
    ''' connection open under strUnqID or on one of its own (the ledger screens ask after closing theirs).
    ''' </summary>
    Public Function FnReturnRecStatusTxn(ByVal strUnqID As String, ByVal strLang As String, ByVal strXML As String, ByRef Coln() As Collection, ByVal strApprove As String, ByVal strReject As String) As Boolean
        Dim drKey As DataRow = objUnAuth.FnTxnKey(strXML)
        Dim blnOwn As Boolean = Not objTxn.FuncIsOpen(strUnqID)
        Try
            If blnOwn Then objTxn.FuncCreateConnection(strUnqID, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
            Return FnReturnRecStatusEnt(strUnqID, strLang, drKey("ScrID"), drKey("KeyVal"), Coln, "", drKey("BrID"))
        Finally
            If blnOwn Then objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' The charges due on account strAcctID (branch strBrID, product strPrdID) for operation strOprID
    ''' on strBusnDt: those of the account's charges (CUS_tAcctCharges) that the product raises for
    ''' that operation (SAM_tPrdChrg), XML rows
    ''' PrdChrgID, Amt (the dues before strBusnDt the approved payments leave unpaid), Yrs, Mnths and
    ''' Days (the age of the oldest of those dues), CalcDays (the same in days); "" when nothing is
    ''' overdue or the product has no rule. The menu and payment option are passed by the screens.
    ''' </summary>
    Public Function Fn_SAM_sGetChrgs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strOprID As String, ByVal strSetGLHeadID As String,
                                     ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String
        Dim strDt As String = clsInstLdgrPosting.FnDate(strBusnDt)
        Dim dtChrg As DataTable = objTxn.FuncGetDataSet(strUnqID, "SELECT c.PrdChrgID, d.Amt, CAST(julianday(@Dt) - julianday(d.Oldest) AS INTEGER) AS CalcDays FROM" &
            " (SELECT DISTINCT r.ChargeID AS PrdChrgID FROM SAM_tPrdChrg r JOIN CUS_tAcctCharges a ON a.ChargeID = r.ChargeID AND a.BrID = @Br AND a.AcctID = @Acct AND a.Approve = 'Y'" &
            " WHERE r.PrdID = @Prd AND r.OprID = @Opr) c," &
            " (SELECT (SELECT COALESCE(SUM(DueAmt), 0) FROM SAM_tAcctDues WHERE BrID = @Br AND PrdID = @Prd AND AcctID = @Acct AND DueDt < @Dt)" &
            " - (SELECT COALESCE(SUM(TxnAmt), 0) FROM SAM_tInstLdgr WHERE AcctBrID = @Br AND PrdID = @Prd AND AcctID = @Acct AND Approve = 'Y') AS Amt," &
            " (SELECT MIN(DueDt) FROM SAM_tAcctDues WHERE BrID = @Br AND PrdID = @Prd AND AcctID = @Acct AND DueDt < @Dt) AS Oldest) d WHERE d.Amt > 0",
            "@Dt", strDt, "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID, "@Opr", strOprID).Tables(0)
        If dtChrg.Rows.Count = 0 Then Return ""
        For Each strCol As String In {"Yrs", "Mnths", "Days"}
            dtChrg.Columns.Add(strCol, GetType(String))
        Next
        For Each drChrg As DataRow In dtChrg.Rows
            Dim dtTo As Date = Date.ParseExact(strDt, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            Dim dtFrom As Date = dtTo.AddDays(-CInt(drChrg("CalcDays")))
            Dim intMonths As Integer = (dtTo.Year - dtFrom.Year) * 12 + dtTo.Month - dtFrom.Month + If(dtTo.Day < dtFrom.Day, -1, 0)
            drChrg("Yrs") = intMonths \ 12 : drChrg("Mnths") = intMonths Mod 12 : drChrg("Days") = (dtTo - dtFrom.AddMonths(intMonths)).Days
        Next
        Return New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLInEltFrmt(dtChrg.DataSet)
    End Function
End Class
End Namespace
