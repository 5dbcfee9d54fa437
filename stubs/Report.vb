' STAND-IN: the report server is outside this program and is not rebuilt. This class only gives
' the address at which that server shows a report: the base URL the setting WELNONO_REPORT_URL names
' (default http://localhost:8080/reports), the report code and its parameters. It calls no network.
Namespace OM_Reports
''' <summary>
''' The address of a report on the report server (a stand-in; see the top of this file).
''' </summary>
Public Class Report
    ''' <summary>
    ''' The address of report strRptCode with the parameters arrParam ("Name=value" each), for user
    ''' strUsrID; the last two arguments are passed by the screens and not read.
    ''' </summary>
    Public Function ViewReport(ByVal strUnqID As String, ByVal strRptCode As String, ByVal strUsrID As String, ByVal arrParam() As String, ByVal objUnused1 As Object, ByVal objUnused2 As Object) As String
        Dim strBase As String = If(Environment.GetEnvironmentVariable("WELNONO_REPORT_URL"), "http://localhost:8080/reports")
        Dim lstQuery As New List(Of String) From {"User=" & Uri.EscapeDataString(If(strUsrID, ""))}
        For Each strParam As String In If(arrParam, New String() {})
            Dim arrPart() As String = strParam.Split("="c, 2)
            lstQuery.Add(Uri.EscapeDataString(arrPart(0)) & "=" & Uri.EscapeDataString(If(arrPart.Length > 1, arrPart(1), "")))
        Next
        Return strBase.TrimEnd("/"c) & "/" & Uri.EscapeDataString(strRptCode) & "?" & String.Join("&", lstQuery)
    End Function
End Class
End Namespace
