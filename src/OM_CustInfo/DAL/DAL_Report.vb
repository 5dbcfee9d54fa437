Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Reports
''' <summary>
''' The parameters of the reports, by report code, in TT_tRptParam.
''' </summary>
Public Class DAL_Report
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' "-1" with the parameters of report strRptCode in their order (ParameterName; ParamSection D:
    ''' the value of column ParameterField of screen table ParamTblName, H: of entity value
    ''' ParameterField, X: the screen's grid, V: ParamValue itself); "0" when the report has none.
    ''' </summary>
    Public Function FnGetParamByOrder(ByVal strUnqID As String, ByVal strRptCode As String) As String()
        Dim dsPar As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT ParameterName, ParamTblName, ParameterField, ParamSection, ParamValue FROM TT_tRptParam WHERE RptCode = @Rpt ORDER BY SlNo", "@Rpt", strRptCode)
        If dsPar.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("0")
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsPar))
    End Function
End Class
End Namespace
