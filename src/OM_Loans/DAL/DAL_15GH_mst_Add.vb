Namespace Loans_DAL
''' <summary>
''' Mandates entered with whole start and end dates, kept in Lon_tNachmandate (the table of the NACH
''' screen, one mandate per branch and account). Status holds this screen's state: "N" new and
''' waiting for approval, "Y" approved; a change waits in the approval queue alone. The save calls
''' take the screen XML wrapped in MAINTAG and answer "-1" for done, "0" for not.
''' </summary>
Public Class DAL_15GH_mst_Add
    Inherits DAL_LoanMstBase

    Public Sub New()
        MyBase.New("Lon_tNachmandate", "Lon_tNachmandate", "BrID,Acctid", "Status", strDropCol:="Uniqueid")
    End Sub

    ''' <summary>
    ''' The stored mandate of account strAcctID of the request's branch.
    ''' </summary>
    Public Function FnGetDSAField(ByVal strUnqID As String, ByVal strAcctID As String) As String()
        Return FnDSAnswer(strUnqID, "SELECT * FROM " & TableName & " WHERE Acctid = @ID AND BrID = @Br", "@ID", strAcctID, "@Br", FnRequestBrID())
    End Function

    ''' <summary>
    ''' The grid of the screen: the mandate on account strAcctID of the request's branch.
    ''' </summary>
    Public Function FuncSelDSA_GRD(ByVal strUnqID As String, ByVal strAcctID As String) As String()
        Return FnDSAnswer(strUnqID,
            "SELECT Uniqueid, BrID, Debitamt, Maxamt, Frequency, Startdate, endate, Status FROM " & TableName & " WHERE Acctid = @ID AND BrID = @Br", "@ID", strAcctID, "@Br", FnRequestBrID())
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
    ''' "A" writes the screen's values and marks the mandate approved. "R" drops a new mandate and
    ''' keeps an approved one as it was. "0" when the account has no mandate.
    ''' </summary>
    Public Function FnSAM_sApprSerMst(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Return FnApprReject(strUnqID, strXML, strOprtn)
    End Function
End Class
End Namespace
