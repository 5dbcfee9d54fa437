Imports System.Globalization
Imports TTDataAccess.FRW.TTDataAccess

Namespace BRValidation
''' <summary>
''' The business rules that a menu's operation must pass before a screen saves: TT_tBRRule names
''' them by menu, operation tag and rule id, and each rule id is a check of this class. A later
''' menu adds its rows there and, for a new rule, its check to FnRule.
''' </summary>
Public Class ClsBRValidation
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private Shared ReadOnly arrDateFormats() As String = {"yyyy-MM-dd", "dd/MM/yyyy"}

    ''' <summary>
    ''' Checks the screen XML strXml (wrapped in MAINTAG) against the rules of menu strMnuId for
    ''' operation strOprtn, on the connection of strUnqID: "-1" when every rule passes (also when the
    ''' menu has none), "0" with an ERRMSG of the failures in (1), their texts in strLang with the
    ''' captions of ScrXmlCaption. The other arguments are passed by the screens and not read.
    ''' </summary>
    Public Function FnBrValidation(ByVal strMnuId As String, ByVal strXml As String, ByVal strOprtn As String, ByVal strUnqID As String, ByVal strLang As String,
                                   Optional ByVal AllowOverride As Boolean = False, Optional ByVal ScrXmlCaption As String = "", Optional ByVal strLogDt As String = "",
                                   Optional ByVal strUsrId As String = "", Optional ByVal strUnused1 As String = "", Optional ByVal strUnused2 As String = "") As String()
        Dim strErr As String = ""
        For Each drRule As DataRow In objTxn.FuncGetDataSet(strUnqID, "SELECT RuleID FROM TT_tBRRule WHERE MnuID = @Mnu AND OprtnTag = @Tag ORDER BY RuleID",
                                                            "@Mnu", strMnuId, "@Tag", strOprtn).Tables(0).Rows
            strErr = FnRule(drRule("RuleID"), strUnqID, strXml, strLang, ScrXmlCaption, strErr)
        Next
        Return DAComCon.FuncResult(If(strErr = "", "-1", "0"), strErr)
    End Function

    ''' <summary>
    ''' strErr with the failures of rule strRuleID added.
    ''' </summary>
    Private Function FnRule(ByVal strRuleID As String, ByVal strUnqID As String, ByVal strXml As String, ByVal strLang As String, ByVal strCaptions As String, ByVal strErr As String) As String
        Select Case strRuleID
            Case "AMCGUARANTEE"
                Return FnAMCAfterGuarantee(strUnqID, strXml, strLang, strCaptions, strErr)
            Case Else
                Throw New ArgumentException("No business rule " & strRuleID)
        End Select
    End Function

    ''' <summary>
    ''' strErr with message strMsgID added, its {0} the caption of TBLCONTROL column strCtrl.
    ''' </summary>
    Private Function FnFail(ByVal strErr As String, ByVal strMsgID As String, ByVal strLang As String, ByVal strCtrl As String, ByVal strCaptions As String) As String
        Return objXMLMsg.FuncAppendMessage(strErr, strMsgID, "VALIDATION", objXMLMsg.FnGetMsg(strMsgID, strLang, strCtrl, "TBLCONTROL", strCaptions), strCtrl)
    End Function

    ''' <summary>
    ''' AMCGUARANTEE: a maintenance contract of an asset account (TBLCONTROL BrId, PrdID, AcctID)
    ''' starts (AMCStartDt, yyyy-MM-dd or dd/MM/yyyy) after the guarantee of the account's approved
    ''' purchase in FAM_tMasterCreation expires: its GuranteeExpDate, or where that is blank, as the
    ''' purchase screen's UI event computes it, DateOfInstall plus GuranteePeriod months; a purchase
    ''' with neither passes. V025 when the account has no approved purchase, V002 on AMCStartDt when it is
    ''' not a date or not after the guarantee.
    ''' </summary>
    Private Function FnAMCAfterGuarantee(ByVal strUnqID As String, ByVal strXml As String, ByVal strLang As String, ByVal strCaptions As String, ByVal strErr As String) As String
        Dim drCtl As DataRow = objTdll.FnXMLTableToDS(strXml, "TBLCONTROL").Tables(0).Rows(0)
        Dim dtPur As DataTable = objTxn.FuncGetDataSet(strUnqID, "SELECT COALESCE(NULLIF(GuranteeExpDate, ''), date(DateOfInstall, '+' || GuranteePeriod || ' months'), '') AS GuranteeExpDate" &
                                                       " FROM FAM_tMasterCreation WHERE BrID = @Br AND PrdID = @Prd AND AccountID = @Acct AND Approve IN ('Y', 'M')",
                                                       "@Br", drCtl("BrId"), "@Prd", drCtl("PrdID"), "@Acct", drCtl("AcctID")).Tables(0)
        If dtPur.Rows.Count = 0 Then Return FnFail(strErr, "V025", strLang, "AcctID", strCaptions)
        Dim dtStart, dtGuarantee As Date
        If Not Date.TryParseExact(CStr(drCtl("AMCStartDt")), arrDateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dtStart) Then Return FnFail(strErr, "V002", strLang, "AMCStartDt", strCaptions)
        If Not Date.TryParseExact(CStr(dtPur.Rows(0)("GuranteeExpDate")), arrDateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dtGuarantee) Then Return strErr
        Return If(dtStart > dtGuarantee, strErr, FnFail(strErr, "V002", strLang, "AMCStartDt", strCaptions))
    End Function
End Class
End Namespace
