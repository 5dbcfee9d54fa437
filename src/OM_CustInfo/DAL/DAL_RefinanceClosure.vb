Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The refinance claims and their closure (OM_RefinanceClosure): SAM_tClaim holds a claim of a
''' refinance (RefiID) of a branch (OprBrID) with its claim number, refinance account, amount and
''' date; Closed "N" while it is open, "Y" once its closure is approved. Calls answer "-1" for
''' done (with DataSet XML where they give rows), "1" (fetches) or "0" (writes) for not.
''' </summary>
Public Class DAL_RefinanceClosure
    Private ReadOnly objTxn As New DAComCon
    Private Const ClaimWhere As String = " WHERE RefiID = @Refi AND ClaimNo = @Claim AND RefiAc = @Ac"

    Public Property ScrXmlSchema As String

    Private Function FnRows(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As String()
        Return objTxn.FuncGetResult(strUnqID, strSQL, "-1", "1", arrParam)
    End Function

    ''' <summary>
    ''' Enters the claim (the claim process of the screen): claim strClaimNo of refinance strRefiID on
    ''' account strRefiAc for strClaimAmt as on strAsonDate, open. "-1", or "0" when that claim is
    ''' closed already or the refinance, claim number or amount is blank.
    ''' </summary>
    Public Function FnLngetClaimMst(ByVal strUnqID As String, ByVal strRefiID As String, ByVal strClaimNo As String, ByVal strClaimAmt As String, ByVal strRefiAc As String, ByVal strAsonDate As String) As String()
        If String.IsNullOrEmpty(strRefiID) OrElse String.IsNullOrEmpty(strClaimNo) OrElse Not IsNumeric(strClaimAmt) Then Return DAComCon.FuncResult("0")
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO SAM_tClaim (RefiID, ClaimNo, RefiAc, ClaimAmt, AsonDate, Closed) VALUES (@Refi, @Claim, @Ac, @Amt, @Dt, 'N')" &
                                                         " ON CONFLICT (RefiID, ClaimNo) DO UPDATE SET RefiAc = excluded.RefiAc, ClaimAmt = excluded.ClaimAmt, AsonDate = excluded.AsonDate WHERE Closed = 'N'",
                                                         "@Refi", strRefiID, "@Claim", strClaimNo, "@Ac", strRefiAc, "@Amt", CDbl(strClaimAmt), "@Dt", strAsonDate)
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' "-1" with TotOS, what the open claim still stands at (its claim amount; no recovery is kept
    ''' in this program); "1" when there is no such open claim.
    ''' </summary>
    Public Function FnRefinOsamt(ByVal strUnqID As String, ByVal strRefiID As String, ByVal strClaimNo As String, ByVal strRefiAc As String) As String()
        Return FnRows(strUnqID, "SELECT ClaimAmt AS TotOS FROM SAM_tClaim" & ClaimWhere & " AND Closed = 'N'", "@Refi", strRefiID, "@Claim", strClaimNo, "@Ac", strRefiAc)
    End Function

    ''' <summary>
    ''' Closes the open claim: "-1", or "0" when there is no such open claim.
    ''' </summary>
    Public Function FnRefinCloseApr(ByVal strUnqID As String, ByVal strRefiAc As String, ByVal strClaimNo As String, ByVal strRefiID As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "UPDATE SAM_tClaim SET Closed = 'Y', ClosedDt = @Now" & ClaimWhere & " AND Closed = 'N'",
                                                         "@Now", Now.ToString("yyyy-MM-dd HH:mm:ss"), "@Refi", strRefiID, "@Claim", strClaimNo, "@Ac", strRefiAc)
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' "-1" with the claims of refinance account strAcctID (branch and product are not kept with a
    ''' claim); "1" when it has none.
    ''' </summary>
    Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Return FnRows(strUnqID, "SELECT RefiID, ClaimNo, RefiAc, ClaimAmt, AsonDate, ClaimAmt AS TTNTotAmt FROM SAM_tClaim WHERE RefiAc = @Ac", "@Ac", strAcctID)
    End Function

    ''' <summary>
    ''' "-1" with the closed claim numbered strPKID (its row number), "1" when there is none.
    ''' </summary>
    Public Function FnGetHist(ByVal strUnqID As String, ByVal strPKID As String) As String()
        Return FnRows(strUnqID, "SELECT RefiID, ClaimNo, RefiAc, ClaimAmt, AsonDate, ClaimAmt AS TTNTotAmt FROM SAM_tClaim WHERE rowid = @PK AND Closed = 'Y'", "@PK", strPKID)
    End Function

    ''' <summary>
    ''' Deletes the open claims of refinance strKey ("OprBrID|RefiId") with the closures of it that
    ''' wait under menu strScrID: "-1"; "0" when it has no open claim.
    ''' </summary>
    Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strKey As String, ByVal strFlag As String, ByVal blnRecID As Boolean) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM SAM_tClaim WHERE RefiID = @Refi AND Closed = 'N'", "@Refi", strKey.Substring(strKey.IndexOf("|"c) + 1))
        If intRows = 0 Then Return DAComCon.FuncResult("0")
        Call New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnDelUnAuthRecs(strUnqID, strScrID, strKey, "")
        Return DAComCon.FuncResult("-1")
    End Function
End Class
End Namespace
