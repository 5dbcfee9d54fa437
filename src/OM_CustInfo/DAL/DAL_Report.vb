Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Reports
''' <summary>
''' The parameters of the reports, by report code, in TT_tRptParam.
''' </summary>
Public Class DAL_Report
    Private ReadOnly objTxn As New DAComCon

    ''' <summary>
    ''' "-1" with the parameters of report strRptCode in their order (ParameterName; ParamSection D:
    ''' the value of column ParameterField of screen table ParamTblName, H: of entity value
    ''' ParameterField, X: the screen's grid, V: ParamValue itself); "0" when the report has none.
    ''' </summary>
    Public Function FnGetParamByOrder(ByVal strUnqID As String, ByVal strRptCode As String) As String()
        Return objTxn.FuncGetResult(strUnqID, "SELECT ParameterName, ParamTblName, ParameterField, ParamSection, ParamValue FROM TT_tRptParam WHERE RptCode = @Rpt ORDER BY SlNo", "-1", "0", "@Rpt", strRptCode)
    End Function
End Class
End Namespace
