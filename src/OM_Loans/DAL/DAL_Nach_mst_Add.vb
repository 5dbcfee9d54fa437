Imports TTDataAccess.FRW.TTDataAccess

Namespace Loans_DAL
''' <summary>
''' NACH mandates in Lon_tNachmandate, one per branch and account. Approve holds the record's
''' state: "N" new and waiting for approval, "M" a change waiting, "Y" approved. The save calls take
''' the screen XML wrapped in MAINTAG and answer "-1" for done, "0" for not.
''' </summary>
Public Class DAL_Nach_mst_Add
    Inherits DAL_LoanMstBase

    Public Sub New()
        MyBase.New("Lon_tNachmandate", "Lon_tNachmandate", "BrID,Acctid", "Approve", strDropCol:="Uniqueid")
    End Sub

    ''' <summary>
    ''' The stored mandate Uniqueid = strKeyID.
    ''' </summary>
    Public Function FnGetDSAField(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return FnDSAnswer(strUnqID, "SELECT * FROM " & TableName & " WHERE Uniqueid = @ID", "@ID", strKeyID)
    End Function

    ''' <summary>
    ''' The grid of the screen: every mandate on the account of mandate strKeyID.
    ''' </summary>
    Public Function FuncSelDSA_GRD(ByVal strUnqID As String, ByVal strKeyID As String) As String()
        Return FnDSAnswer(strUnqID,
            "SELECT m.Uniqueid, m.Debitamt, m.Maxamt, m.Frequency, m.Cycle, m.Approve FROM " & TableName & " m JOIN " & TableName & " k ON k.BrID = m.BrID AND k.Acctid = m.Acctid WHERE k.Uniqueid = @ID ORDER BY m.Uniqueid", "@ID", strKeyID)
    End Function

    ''' <summary>
    ''' Stores a new mandate as waiting for approval; "0" with a Msg when the account has one.
    ''' </summary>
    Public Function FnSAM_sSerTaxMstInsert(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drMandate As DataRow = FnRow(strXML)
        If FnKeyCount(strUnqID, drMandate) > 0 Then Return FnMsg("Account already has a mandate")
        Return FnInsertNew(strUnqID, drMandate)
    End Function

    ''' <summary>
    ''' Marks the approved mandate as having a change waiting; "0" when there is no approved one.
    ''' </summary>
    Public Function FnSAM_sSerTaxMstInsertModify(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = 'M'" & KeyWhere & " AND Approve IN ('Y', 'M')", FnKeyParams(FnRow(strXML)))
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' "A" writes the screen's values and marks the mandate approved; "R" drops a new mandate and
    ''' keeps an approved one as it was. "0" when no mandate waits.
    ''' </summary>
    Public Function FnSAM_sApprSerMst(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Return FnApprReject(strUnqID, strXML, strOprtn)
    End Function

    ''' <summary>
    ''' A rejected change puts the mandate back to approved; that counts, a mandate not waiting does not.
    ''' </summary>
    Protected Overrides Function FnRejectKept(ByVal strUnqID As String, ByVal drRow As DataRow) As Integer
        Return objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = 'Y'" & KeyWhere & " AND Approve = 'M'", FnKeyParams(drRow))
    End Function
End Class
End Namespace
