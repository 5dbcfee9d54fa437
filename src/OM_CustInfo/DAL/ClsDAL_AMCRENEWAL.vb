Namespace DAL_CustInfo
''' <summary>
''' The renewals of approved contracts for a new period (OM_AMCRENEWAL) in FAM_tAMCRenewal, one
''' after another. An approved renewal's vendor, period, dates, terms, amount and remarks become
''' its contract's in FAM_tAMCMaster.
''' </summary>
Public Class ClsDAL_AMCRENEWAL
    Inherits ClsDAL_AMCBase

    Public Sub New()
        MyBase.New("FAM_tAMCRenewal", ContractCols, ContractMap, False)
    End Sub

    ''' <summary>
    ''' A renewal needs the account's approved contract.
    ''' </summary>
    Protected Overrides Function FnMissing(ByVal strUnqID As String, ByVal drRow As DataRow) As String
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM FAM_tAMCMaster" & KeyWhere & " AND Approve = 'Y'", FnKey(drRow("BrID"), drRow("PrdID"), drRow("AcctID")))
        Return If(CLng(objCnt) = 0, "The approved AMC contract of account " & drRow("AcctID"), "")
    End Function

    ''' <summary>
    ''' Writes the approved renewal's terms to its contract, as changed by the renewal's approver.
    ''' </summary>
    Protected Overrides Function FnApplied(ByVal strUnqID As String, ByVal lngRow As Long) As Boolean
        Const Terms As String = "VendorID, AMCPeriod, AMCStartDt, AMCEndDt, ContractDt, Comprehensive, PartsIncludesInAMC, AMCAmount, Remarks"
        Return objTxn.FuncExecNonQuery(strUnqID, "UPDATE FAM_tAMCMaster SET (" & Terms & ", LstModBy, LstModDt) = (SELECT " & Terms & ", LstApprvdBy, LstApprvdDt FROM FAM_tAMCRenewal WHERE rowid = @Row)" &
                                       " WHERE Approve = 'Y' AND (BrID, PrdID, AcctID) = (SELECT BrID, PrdID, AcctID FROM FAM_tAMCRenewal WHERE rowid = @Row)", "@Row", lngRow) > 0
    End Function
End Class
End Namespace
