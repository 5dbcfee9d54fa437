Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.DAL
''' <summary>
''' The share instalment ledger (OM_CUSInstLdgr): share capital paid into a share account
''' (CUS_tShrAcctMst) as instalment groups, each a header in CUS_tShrInstLdgrHdr (shares bought,
''' their price ShrAmt, certificate CertNo and distinctive numbers DistFrom to DistTo) and its ledger
''' entries in SAM_tInstLdgr (see clsInstLdgrPosting). A group waits for approval (Approve "N"),
''' is approved ("Y") or rejected (Reject "Y"); each of these states is kept in the history table
''' (_H). The operations (SAM_tOprtnMst) and their GL heads (SAM_tOprtnHead) set what a group posts.
''' Certificate and distinctive numbers come from the sequences Cert and Dist. The calls answer
''' "-1" with DataSet XML in (1), or "0".
''' </summary>
Public Class DAL_CusInstLdgr
    Protected ReadOnly objTxn As New DAComCon
    Protected ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objSeq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Protected ReadOnly HdrTable As String
    Protected Const GroupWhere As String = clsInstLdgrPosting.GroupWhere

    Public Sub New()
        Me.New("CUS")
    End Sub

    ''' <summary>
    ''' The ledger of module strModule ("CUS" shares, "INT" dividends).
    ''' </summary>
    Protected Sub New(ByVal strModule As String)
        HdrTable = clsInstLdgrPosting.FnHdrTable(strModule)
    End Sub

    Public Property ScrXmlSchema As String

    Protected Shared Function FnGrp(ByVal strBrID As String, ByVal objInsGrp As Object, ByVal strBusnDt As String) As Object()
        Return {"@Br", strBrID, "@Dt", clsInstLdgrPosting.FnDate(strBusnDt), "@Grp", objInsGrp}
    End Function

    ''' <summary>
    ''' "-1" with the rows of a select as DataSet XML, "0" when it found none.
    ''' </summary>
    Protected Function FnFetch(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As String()
        Return objTxn.FuncGetResult(strUnqID, strSQL, "-1", "0", arrParam)
    End Function

    Private Function FnSeqValue(ByVal strXML As String) As Long
        Return CLng(objTdll.FnXMLToDS(strXML).Tables(0).Rows(0)("Value"))
    End Function

    ''' <summary>
    ''' "-1" with CurrentVal, the certificate number the next group will take (sequence strPurpose).
    ''' </summary>
    Public Function FnSHARES_sGetCurCerNum(ByVal strUnqID As String, ByVal strPurpose As String) As String()
        Return FnFetch(strUnqID, "SELECT @Val AS CurrentVal", "@Val", FnSeqValue(objSeq.GetNextValue(strUnqID, strPurpose)))
    End Function

    ''' <summary>
    ''' Takes certificate number strCurVal of sequence strPurpose (or the next free one when it is
    ''' taken): "-1" with the number taken.
    ''' </summary>
    Public Function FnSHARES_sSetNextCerNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strCurVal As String) As String()
        Return DAComCon.FuncResult("-1", FnSeqValue(objSeq.SetNextValue(strUnqID, strCurVal, strPurpose)))
    End Function

    ''' <summary>
    ''' "-1" with DistinctFrom and DistinctTo, the distinctive numbers of strNoOfShr shares: the next
    ''' free ones of sequence strPurpose. A save (tag NC or GC) takes them; other tags only show them.
    ''' </summary>
    Public Function FnSHARES_GetDistinctvalues(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strNoOfShr As String, ByVal strMnuID As String, ByVal strOprtn As String) As String()
        Dim lngShares As Long = CLng(clsInstLdgrPosting.FnAmt(strNoOfShr))
        Dim lngFrom As Long = FnSeqValue(objSeq.GetNextValue(strUnqID, strPurpose))
        If lngShares > 0 AndAlso (strOprtn = "NC" OrElse strOprtn = "GC") Then objSeq.SetNextValue(strUnqID, lngFrom + lngShares - 1, strPurpose)
        Return FnFetch(strUnqID, "SELECT @From AS DistinctFrom, @To AS DistinctTo", "@From", lngFrom, "@To", lngFrom + Math.Max(lngShares, 1) - 1)
    End Function

    ''' <summary>
    ''' Marks share suspense transaction strShrSusTxnID reversed. No share suspense receipts are kept
    ''' in this program (no screen records them), so there is none to mark: "-1".
    ''' </summary>
    Public Function FnShr_UpdateIsRvrsl(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strOprtn As String, ByVal strShrSusTxnID As String, ByVal strBusnsDate As String) As String()
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' The product (PrdID) of operation strOprID and whether its dues are shown (ShowApprop).
    ''' </summary>
    Public Function Fn_SAM_sSelOprtnPrdID(ByVal strUnqID As String, ByVal strOprID As String, ByVal strMnuID As String) As String()
        Return FnFetch(strUnqID, "SELECT PrdID, ShowApprop FROM SAM_tOprtnMst WHERE OprID = @Opr", "@Opr", strOprID)
    End Function

    ''' <summary>
    ''' The operation of product strPrdID (OprtnID, OprtnName) and InsGrpID, the group of account
    ''' strAcctID waiting on strBusnDt, or 0 when none waits.
    ''' </summary>
    Public Function Fn_CUS_sSelOprtnIDFrmPrnt(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String()
        Return FnFetch(strUnqID, "SELECT o.OprID AS OprtnID, o.OprtnName, COALESCE((SELECT MAX(InsGrpID) FROM " & HdrTable & " h WHERE h.BrID = @Br AND h.PrdID = @Prd AND h.AcctID = @Acct" &
                       " AND h.BusnDt = @Dt AND h.Approve = 'N' AND h.Reject = 'N'), 0) AS InsGrpID FROM SAM_tOprtnMst o WHERE o.PrdID = @Prd ORDER BY o.OprID LIMIT 1",
                       "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID, "@Dt", clsInstLdgrPosting.FnDate(strBusnDt))
    End Function

    ''' <summary>
    ''' "-1" with the menu (ParentMnuID of SAM_tOprtnMst) under which the accounts of product
    ''' strPrdID are opened; "0" when the product names none.
    ''' </summary>
    Public Function Fn_SAM_sGetParentMnuID(ByVal strUnqID As String, ByVal strPrdID As String) As String()
        Dim objMnu As Object = objTxn.FuncExecScalar(strUnqID, "SELECT MAX(ParentMnuID) FROM SAM_tOprtnMst WHERE PrdID = @Prd", "@Prd", strPrdID)
        If objMnu Is Nothing OrElse IsDBNull(objMnu) OrElse CStr(objMnu) = "" Then Return DAComCon.FuncResult("0")
        Return DAComCon.FuncResult("-1", CStr(objMnu))
    End Function

    ''' <summary>
    ''' The type of operation strOprID (OprtnType of SAM_tOprtnMst).
    ''' </summary>
    Public Function FnSelOprtnType(ByVal strUnqID As String, ByVal strOprID As String) As String
        Return Convert.ToString(objTxn.FuncExecScalar(strUnqID, "SELECT OprtnType FROM SAM_tOprtnMst WHERE OprID = @Opr", "@Opr", strOprID))
    End Function

    ''' <summary>
    ''' "-1" when strAcctID is an approved account of product strPrdID in branch strBrID
    ''' (CUS_tShrAcctMst); else "0" with a row ERRORNO V025, CTRL AcctID, VALUE the account.
    ''' </summary>
    Public Function Fn_CUS_sValdAcctStat(ByVal strUnqID As String, ByVal strOprID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
        Dim arrRes() As String = FnFetch(strUnqID, "SELECT 'V025' AS ERRORNO, 'AcctID' AS CTRL, @Acct AS VALUE WHERE NOT EXISTS (SELECT 1 FROM CUS_tShrAcctMst" &
                                         " WHERE BrID = @Br AND PrdID = @Prd AND AcctID = @Acct AND Approve = 'Y')", "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
        Return If(arrRes(0) = "-1", DAComCon.FuncResult("0", arrRes(1)), DAComCon.FuncResult("-1"))
    End Function

    ''' <summary>
    ''' "-1" with the customer (CusID) of the account, "0" when there is no such account.
    ''' </summary>
    Public Function Fn_CSH_sSelImageCusID(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Dim objCus As Object = objTxn.FuncExecScalar(strUnqID, "SELECT CusID FROM CUS_tShrAcctMst WHERE BrID = @Br AND PrdID = @Prd AND AcctID = @Acct", "@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID)
        If objCus Is Nothing OrElse IsDBNull(objCus) Then Return DAComCon.FuncResult("0")
        Return DAComCon.FuncResult("-1", CStr(objCus))
    End Function

    ''' <summary>
    ''' "-1" with ShareAmount, the price of a share of product strPrdID on strBusnDt (the latest of
    ''' CUS_tShrValue from before or on that day; "0" when there is none).
    ''' </summary>
    Public Function Fn_CUS_sGetShrAmt(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strBusnDt As String) As String()
        Return FnFetch(strUnqID, "SELECT COALESCE((SELECT ShareAmount FROM CUS_tShrValue WHERE PrdID = @Prd AND FromDt <= @Dt ORDER BY FromDt DESC LIMIT 1), '0') AS ShareAmount",
                       "@Prd", strPrdID, "@Dt", clsInstLdgrPosting.FnDate(strBusnDt))
    End Function

    ''' <summary>
    ''' Writes the group's header as it now stands to the history table (_H): "-1".
    ''' </summary>
    Public Function Func_CUS_sINSInstLdgr_H(ByVal strBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strUnqID As String) As String()
        objTxn.FuncExecNonQuery(strUnqID, "INSERT OR REPLACE INTO " & HdrTable & "_H SELECT * FROM " & HdrTable & GroupWhere, FnGrp(strBrID, intInsGrp, strBusnDt))
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "-1" with the group's SendToEdit ("Y" while it waits for approval), LstModBy and LstModDt;
    ''' "0" when there is no such group.
    ''' </summary>
    Public Function Func_CUS_sFetchRecdStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strIDHFetch As String) As String()
        Return FnFetch(strUnqID, "SELECT CASE WHEN Approve = 'N' AND Reject = 'N' THEN 'Y' ELSE 'N' END AS SendToEdit, COALESCE(LstModBy, CrtdBy) AS LstModBy," &
                       " COALESCE(LstModDt, CrtdDt) AS LstModDt FROM " & HdrTable & GroupWhere, FnGrp(strBrID, intInsGrp, strBusnDt))
    End Function

    ''' <summary>
    ''' "-1" with the GL heads of operation strOprID (GLHeadName), the grid's amount columns.
    ''' </summary>
    Public Function Func_sSelOprsOptions(ByVal strUnqID As String, ByVal strOprID As String) As String()
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID, "SELECT GLHeadName FROM SAM_tOprtnHead WHERE OprID = @Opr ORDER BY SlNo", "@Opr", strOprID)))
    End Function

    ''' <summary>
    ''' The entries of group intInsGrp (branch strBrID, day strBusnDt) in two tables: the entries
    ''' with their grid and header values, and the grid rows (insgrpSlno). strJVType "N" reads a
    ''' group waiting for approval, "V" an approved one, "Y" (history) one approved or rejected.
    ''' "-1" with no tables when there is no such group.
    ''' </summary>
    Public Function Fn_CUS_sInstLdgr_SEL(ByVal strUnqID As String, ByVal strBrID As String, ByVal strMnuID As String, ByVal strOprID As String, ByVal strBusnDt As String, ByVal intInsGrp As Integer,
                                         ByVal strJVType As String, ByVal strJVNo As String, ByVal strIDHFetch As String) As String()
        Dim strState As String = If(strJVType = "V", "h.Approve = 'Y'", If(strJVType = "Y", "(h.Approve = 'Y' OR h.Reject = 'Y')", "h.Approve = 'N' AND h.Reject = 'N'"))
        Dim arrGrp() As Object = FnGrp(strBrID, intInsGrp, strBusnDt)
        Dim dsSel As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT o.OprtnName AS SetlmntName, l.AcctBrID AS BrID, l.PrdID, l.AcctID, l.CyID, h.NoOfShr, h.ShrAmt, h.CertNo, h.DistFrom, h.DistTo," &
            " h.ShrAmt AS ShareAmount, '' AS ShrSusTxnID, '' AS SusTxnAmt, '' AS BusnsDate, l.TxnBrID, l.TxnPrdID, l.TxnAcctNo, '' AS TxnJVNo, l.InstrNo, l.InstrDt, '' AS DrawnBnk, '' AS DrawnBr," &
            " '' AS TxnInFavourOf, '' AS GLHeadIdCD, '' AS GLHead, l.BusnDt AS ValueDt, l.BusnDt AS AvailDt, l.Narration, l.SetGLHeadID, l.PK_ID, '' AS IDHID, 'N' AS AutoCr, '' AS GLHeadGrp," &
            " '' AS VchType, l.InsGrpSlNo, '' AS AOprtnID, '' AS DTXTAOprtnID, '' AS DLTXTTrnProduct, '' AS DLTXTTrnACNo, '' AS DLTXTTrnBranchName, 'N' AS IsIDH, '' AS GrdRecStatus," &
            " COALESCE(l.TokenNo, 0) AS TokenNo, l.TxnID, '' AS FASTxnID, '' AS TmpVch, l.OprID, l.TxnAmt, l.GLHeadName, l.OptnTypeID, h.Approve, h.Reject" &
            " FROM SAM_tInstLdgr l JOIN " & HdrTable & " h ON h.BrID = l.BrID AND h.BusnDt = l.BusnDt AND h.InsGrpID = l.InsGrpID LEFT JOIN SAM_tOprtnMst o ON o.OprID = l.OprID" &
            " WHERE l.BrID = @Br AND l.BusnDt = @Dt AND l.InsGrpID = @Grp AND " & strState & " ORDER BY l.InsGrpSlNo, l.PK_ID", arrGrp)
        If dsSel.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("-1", "")
        Dim dtRows As DataTable = objTxn.FuncGetDataSet(strUnqID, "SELECT DISTINCT InsGrpSlNo AS insgrpSlno FROM SAM_tInstLdgr" & GroupWhere & " ORDER BY InsGrpSlNo", arrGrp).Tables(0).Copy()
        dtRows.TableName = "Table1"
        dsSel.Tables.Add(dtRows)
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsSel))
    End Function

    ''' <summary>
    ''' "-1" with the number of grid rows of the group in (1).
    ''' </summary>
    Public Function Func_CUS_sSelHdrCntForInsGrpID(ByVal strUnqID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strBrID As String) As String()
        Return DAComCon.FuncResult("-1", CStr(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(DISTINCT InsGrpSlNo) FROM SAM_tInstLdgr" & GroupWhere, FnGrp(strBrID, intInsGrp, strBusnDt))))
    End Function

    ''' <summary>
    ''' "-1" with the InsGrpID and OprID of the group that queue entry strPKID holds (none when the
    ''' entry is gone).
    ''' </summary>
    Public Function Func_CUS_sSelUNAuthorisedRec(ByVal strUnqID As String, ByVal strPKID As String) As String()
        Dim dsOut As New DataSet
        Dim dtOut As DataTable = dsOut.Tables.Add("Table")
        dtOut.Columns.Add("InsGrpID", GetType(String)) : dtOut.Columns.Add("OprID", GetType(String))
        Dim objXML As Object = objTxn.FuncExecScalar(strUnqID, "SELECT XMLData FROM TT_tUnAuth WHERE HDU_PK_ID = @PK", "@PK", strPKID)
        If objXML IsNot Nothing AndAlso Not IsDBNull(objXML) Then
            Dim drHdr As DataRow = objTdll.FnXMLToDS(CStr(objXML)).Tables("HeaderDetail").Rows(0)
            dtOut.Rows.Add(drHdr("InsGrpID"), drHdr("OprtnID"))
        End If
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsOut))
    End Function

    ''' <summary>
    ''' "-1" with the account of the group (BrId, PrdID, AcctID) of operation strOprID; "0" when
    ''' there is no such group.
    ''' </summary>
    Public Function FnGetKeyRecs(ByVal strUnqID As String, ByVal strOprID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String) As String()
        Return FnFetch(strUnqID, "SELECT BrID AS BrId, PrdID, AcctID FROM " & HdrTable & " WHERE OprID = @Opr AND InsGrpID = @Grp AND BusnDt = @Dt",
                       "@Opr", strOprID, "@Grp", intInsGrp, "@Dt", clsInstLdgrPosting.FnDate(strBusnDt))
    End Function

    ''' <summary>
    ''' Rejects the waiting group: its header and entries are marked Reject "Y" and kept. "-1", or
    ''' "0" when that group is not waiting.
    ''' </summary>
    Public Function Fn_CUS_sInstLdgr_RJT(ByVal strUnqID As String, ByVal strBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal AllowOverride As Boolean) As String()
        Dim arrGrp() As Object = FnGrp(strBrID, intInsGrp, strBusnDt)
        If objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & HdrTable & " SET Reject = 'Y'" & GroupWhere & " AND Approve = 'N' AND Reject = 'N'", arrGrp) = 0 Then Return DAComCon.FuncResult("0")
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE SAM_tInstLdgr SET Reject = 'Y'" & GroupWhere, arrGrp)
        Return DAComCon.FuncResult("-1")
    End Function
End Class
End Namespace
