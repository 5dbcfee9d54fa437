Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The month's pay run for every employee (OM_PayProcess) and its pay slip: the run computes each
''' employee's pay of the month into PAY_tSalary (see clsDAL_PaySheet), once a month and in month order,
''' after the month's staff-loan demand is raised.
''' </summary>
Public Class clsDAL_PayProcess
    Inherits clsDAL_PaySheet

    ''' <summary>
    ''' Whether the staff-loan demand of month strMonth of strYear is raised: "-1" with DataSet XML whose
    ''' first cell is "No" while a loan of SAM_tEmpLoan started by the month's end waits for approval
    ''' (new or changed), else "Yes".
    ''' </summary>
    Public Function FnCheckSSLDmd(ByVal strUnqID As String, ByVal strMonth As String, ByVal strYear As String) As String()
        Dim strLast As String = New DateTime(CInt(strYear), CInt(strMonth), 1).AddMonths(1).AddDays(-1).ToString("yyyy-MM-dd")
        Return FnFetch(strUnqID, "SELECT CASE WHEN EXISTS (SELECT 1 FROM SAM_tEmpLoan WHERE Approve <> 'Y' AND IFNULL(StartDt, '') <= @Last) THEN 'No' ELSE 'Yes' END AS SSLDemand", "@Last", strLast)
    End Function

    ''' <summary>
    ''' Runs the pay of month strMonth of strYear for the employees of every branch (FnRunPay).
    ''' </summary>
    Public Function FnExecPayProc(ByVal strUnqID As String, ByVal strMonth As String, ByVal strYear As String) As String()
        Return FnRunPay(strUnqID, strMonth, strYear, "", "", "RUN")
    End Function
End Class
End Namespace
