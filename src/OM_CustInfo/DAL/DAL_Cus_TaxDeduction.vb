Imports TTDataAccess.FRW.TTDataAccess

Namespace CustInfo.DAL
''' <summary>
''' The tax deduction (TDS) details of a customer (OM_Cus_TaxDeduction), one row per branch and
''' customer in CUS_tTaxDeduction, from the screen's CUS_tCusMst row (PANNo, TDSApplicable, TDSRate,
''' Form15GH, Form15GHDt, ExemptionLimit). Approve "N" while new details wait for approval, "Y"
''' approved; SendToEdit "Y" while a change waits (the change is applied when it is approved).
''' </summary>
Public Class DAL_Cus_TaxDeduction
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const Table As String = "CUS_tTaxDeduction"
    Private Const CusWhere As String = " WHERE BrID = @Br AND CusID = @Cus"

    Public Property ScrXmlSchema As String

    ''' <summary>
    ''' Writes the details of the request (MAINTAG screen XML) by tag: NC stores them waiting for
    ''' approval, MC marks the stored ones changed, A stores the request's values approved, R drops
    ''' new details or keeps the approved ones unchanged. "-1", or "0" when the customer has no
    ''' details in the state the tag needs (NC: when it has details already).
    ''' </summary>
    Public Function FnCUS_sINSTaxDeductionDetls(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Dim drCus As DataRow = objTdll.FnXMLTableToDS(strXML, "CUS_tCusMst").Tables(0).Rows(0)
        Dim strUsr As String = objTdll.FnXMLTableToDS(strXML, "ENTITY").Tables(0).Rows(0)("evUsrId")
        Dim arrKey() As Object = {"@Br", drCus("BrID"), "@Cus", drCus("CusID"), "@Usr", strUsr, "@Now", Now.ToString("yyyy-MM-dd HH:mm:ss")}
        For Each strCol As String In {"Approve", "SendToEdit", "CrtdBy", "CrtdDt", "LstApprvdBy"}
            If Not drCus.Table.Columns.Contains(strCol) Then drCus.Table.Columns.Add(strCol, GetType(String))
        Next
        Dim intRows As Integer
        Select Case strOprtn
            Case "NC"
                If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & Table & CusWhere, arrKey)) > 0 Then Return DAComCon.FuncResult("0")
                drCus("Approve") = "N" : drCus("SendToEdit") = "N" : drCus("CrtdBy") = strUsr : drCus("CrtdDt") = arrKey(7)
                intRows = objTxn.FuncInsertRow(strUnqID, Table, drCus)
            Case "MC"
                intRows = objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & Table & " SET SendToEdit = 'Y', LstModBy = @Usr, LstModDt = @Now" & CusWhere, arrKey)
            Case "A"
                drCus("Approve") = "Y" : drCus("SendToEdit") = "N" : drCus("LstApprvdBy") = strUsr
                intRows = objTxn.FuncUpdateRow(strUnqID, Table, drCus, "BrID, CusID")
            Case "R"
                intRows = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & Table & CusWhere & " AND Approve = 'N'", arrKey) +
                          objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & Table & " SET SendToEdit = 'N'" & CusWhere & " AND Approve = 'Y'", arrKey)
        End Select
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' The stored details of customer strCusID of branch strBrID as DataSet XML (one row, the
    ''' screen's CUS_tCusMst columns), "" when there are none.
    ''' </summary>
    Public Function FnCUS_sViewTaxDeductDetails(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String
        Return objTxn.FuncGetResult(strUnqID, "SELECT BrID, CusID, PANNo, TDSApplicable, TDSRate, Form15GH, Form15GHDt, ExemptionLimit FROM " & Table & CusWhere, "-1", "0",
                                    "@Br", strBrID, "@Cus", strCusID)(1)
    End Function

    ''' <summary>
    ''' The approval of the parent screen's record queued with these details under menu strMnuID:
    ''' that screen applies its own record; here it needs nothing more. "-1".
    ''' </summary>
    Public Function Fn_SAM_sParentApprvl(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String) As String()
        Return DAComCon.FuncResult("-1")
    End Function
End Class
End Namespace
