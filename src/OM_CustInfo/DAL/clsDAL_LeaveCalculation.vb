Namespace DAL_CustInfo
''' <summary>
''' The month's pay run of one branch by leave type (OM_LeaveCalculation): the run of OM_PayProcess on
''' the same pay figures (clsDAL_PaySheet) for the branch's employees, each earning reduced by the days
''' of approved leave of the type taken in the month over the days of the month; the pay slip view.
''' </summary>
Public Class clsDAL_LeaveCalculation
    Inherits clsDAL_PaySheet

    ''' <summary>
    ''' Runs the pay of month strMonth of strYear for the employees of branch strBrID, reduced for the
    ''' leave of type strLevType (FnRunPay, Source LEAVE).
    ''' </summary>
    Public Function FnExecPayProc(ByVal strUnqID As String, ByVal strBrID As String, ByVal strMonth As String, ByVal strYear As String, ByVal strLevType As String) As String()
        Return FnRunPay(strUnqID, strMonth, strYear, strBrID, strLevType, "LEAVE")
    End Function
End Class
End Namespace
