Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.DAL
''' <summary>
''' The dividend payment ledger (OM_DivPayLdgr): a member's dividend for the years FromYr to ToYr,
''' paid as an instalment group of the dividend ledger (header INT_tInstLdgrHdr, module "INT") into
''' the account BRSAcctID (product BRSPrdID), an approved share account of the member. The dividend of
''' a year is the rate declared for the share product (CUS_tDivRate) on the share capital of the
''' account's approved share groups; a year once paid (CUS_tDivPaid) is not paid again. The other
''' members are those of the share ledger.
''' </summary>
Public Class DAL_DivPayLdgr
    Inherits DAL_CusInstLdgr

    Public Sub New()
        MyBase.New("INT")
    End Sub

    ''' <summary>
    ''' "-1" with the dividend of account strAcctID (branch strBrID, product strPrdID) for the unpaid
    ''' years strFromYr to strToYr: NoOfShr the shares of its approved share groups, Rate the sum of
    ''' the rates declared for those years, DivAmt Rate percent of the share capital (shares times
    ''' their price) rounded to 2 places.
    ''' </summary>
    Public Function Fn_CUS_sSelDivAmt(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strFromYr As String, ByVal strToYr As String) As String()
        Return FnFetch(strUnqID, "SELECT s.NoOfShr, r.Rate, ROUND(s.Capital * r.Rate / 100.0, 2) AS DivAmt FROM" &
                       " (SELECT COALESCE(SUM(CAST(NoOfShr AS REAL)), 0) AS NoOfShr, COALESCE(SUM(CAST(NoOfShr AS REAL) * CAST(ShrAmt AS REAL)), 0) AS Capital FROM CUS_tShrInstLdgrHdr" &
                       " WHERE BrID = @Br AND PrdID = @Prd AND AcctID = @Acct AND Approve = 'Y') s," &
                       " (SELECT COALESCE(SUM(Rate), 0) AS Rate FROM CUS_tDivRate d WHERE d.PrdID = @Prd AND d.DivYr BETWEEN CAST(@From AS INTEGER) AND CAST(@To AS INTEGER)" &
                       " AND NOT EXISTS (SELECT 1 FROM CUS_tDivPaid p WHERE p.BrID = @Br AND p.AcctID = @Acct AND p.DivYr = d.DivYr)) r",
                       "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID, "@From", strFromYr, "@To", strToYr)
    End Function

    ''' <summary>
    ''' "-1" with the dividend part of group intInsGrp: CusPrdID (the share product, BRSPrdID),
    ''' NoOfShr, ShrAmt, CertNo, DivRate, DivAmt, PerShrAmt (the share price), PrdID and AcctID.
    ''' </summary>
    Public Function Fn_DIV_sInstLdgr_SEL(ByVal strUnqID As String, ByVal strBrID As String, ByVal strMnuID As String, ByVal strOprID As String, ByVal strBusnDt As String, ByVal intInsGrp As Integer) As String()
        Return FnFetch(strUnqID, "SELECT BRSPrdID AS CusPrdID, NoOfShr, ShrAmt, CertNo, DistFrom AS DivRate, DistTo AS DivAmt, ShrAmt AS PerShrAmt, PrdID, AcctID FROM " & HdrTable & GroupWhere,
                       FnGrp(strBrID, intInsGrp, strBusnDt))
    End Function

    ''' <summary>
    ''' "-1" with the account strAcctID of product strPrdID that group intInsGrp pays into (BrID,
    ''' AcctID, CusID, PrdID); "0" when it is no account of the branch.
    ''' </summary>
    Public Function Fn_CUS_sGetAccountDet(ByVal strUnqID As String, ByVal strBOXML As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal intInsGrp As Integer) As String()
        Return FnFetch(strUnqID, "SELECT BrID, AcctID, CusID, PrdID FROM CUS_tShrAcctMst WHERE BrID = @Br AND PrdID = @Prd AND AcctID = @Acct", "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
    End Function

    ''' <summary>
    ''' "-1" with the ledger entries of group intInsGrp of branch strBrID on strBusnDt (GLHeadName,
    ''' AcctID, TxnAmt), as they are posted.
    ''' </summary>
    Public Function FnJL_GetLdgrDetl_CUS(ByVal strUnqID As String, ByVal strBrID As String, ByVal strUsrID As String, ByVal strBusnDt As String, ByVal strXML As String, ByVal intInsGrp As Integer) As String()
        Return FnFetch(strUnqID, "SELECT GLHeadName, AcctID, TxnAmt FROM SAM_tInstLdgr" & GroupWhere & " ORDER BY PK_ID", FnGrp(strBrID, intInsGrp, strBusnDt))
    End Function
End Class
End Namespace
