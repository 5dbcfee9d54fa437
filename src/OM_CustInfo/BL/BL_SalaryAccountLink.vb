Imports TTDataAccess.FRW.TTDataAccess

Namespace Global
''' <summary>
''' The check of OM_SalaryAccountLink on the link it opens (TBLCONTROL BranchID, EmployeeID,
''' AccountType). The screen reaches the class and its Shared FnIsHistory through its own
''' Imports BL_SalaryAccountLink, so the class is in the global namespace.
''' </summary>
Public Class BL_SalaryAccountLink
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' "0" with the screen XML and message V017 in (1) when the link waits for approval as new;
    ''' else "-1" with the screen XML.
    ''' </summary>
    Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drLink As DataRow = objTdll.FnXMLTableToDS(strXML, "TBLCONTROL").Tables(0).Rows(0)
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tSalaryAcctLink WHERE BrID = @Br AND EmpID = @Emp AND AcctType = @Type AND Approve = 'N'",
                                                     "@Br", drLink("BranchID"), "@Emp", drLink("EmployeeID"), "@Type", drLink("AccountType"))
        If CLng(objCnt) = 0 Then Return DAComCon.FuncResult("-1", strXML)
        Return DAComCon.FuncResult("0", objXMLMsg.FuncAddMessage(strXML, ScrXmlSchema, "V017", "VALIDATION", objTdll.FNReadResource("V017", "en-US", "MSG")))
    End Function

    ''' <summary>
    ''' Whether menu strMnuID of screen strScrID keeps a history of its records: "N", the salary
    ''' account links keep none (the screen does not read the answer).
    ''' </summary>
    Public Shared Function FnIsHistory(ByVal strUnqID As String, ByVal strScrID As String, ByVal strMnuID As String) As String
        Return "N"
    End Function
End Class
End Namespace
