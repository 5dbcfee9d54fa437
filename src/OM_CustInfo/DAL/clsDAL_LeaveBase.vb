Imports System.Globalization
Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The leave balance rule, which the leave screen (OM_EmpLeave) and the leave-fare claim (OM_EmpLFC)
''' both compute: the days of a leave type an employee has on a date are the days granted less the
''' days taken in the rows (SAM_tEmpLeaveDetl) of his approved leave records of that type
''' (SAM_tEmpLeave) dated (FromDt) on or before it, less the days of that type surrendered with his
''' leave-fare claims (EMPLFC: LFCSurrDay of LFCSurrLEvTyp on LFCSurrDt) on or before it.
''' </summary>
Public MustInherit Class clsDAL_LeaveBase
    Inherits clsDAL_PayBase

    ''' <summary>
    ''' The balance of leave type strLevTyp of employee strEmpNo on strDate, in days.
    ''' </summary>
    Protected Function FnLeaveBalance(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strLevTyp As String, ByVal strDate As String) As Decimal
        Return FnNum(objTxn.FuncExecScalar(strUnqID,
            "SELECT IFNULL((SELECT SUM(IFNULL(CAST(d.GrantDays AS REAL), 0) - IFNULL(CAST(d.TakenDays AS REAL), 0)) FROM SAM_tEmpLeaveDetl d JOIN SAM_tEmpLeave l ON l.LeaveID = d.LeaveID" &
            "  WHERE l.EmpNo = @Emp AND l.LevTyp = @Typ AND l.Approve = 'Y' AND d.FromDt <= @Dt), 0)" &
            " - IFNULL((SELECT SUM(CAST(LFCSurrDay AS REAL)) FROM EMPLFC WHERE EmpNo = @Emp AND LFCSurrLEvTyp = @Typ AND LFCSurrDt <= @Dt), 0)",
            "@Emp", strEmpNo, "@Typ", strLevTyp, "@Dt", strDate))
    End Function

    ''' <summary>
    ''' The balance of leave type strLevTyp of employee strEmpNo on strDate (see the class): "-1" with
    ''' its whole days (BalDays, first column) and the fraction of a day left (BalFrcDays).
    ''' </summary>
    Public Function FnCalLvDays(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strLevTyp As String, ByVal strDate As String) As String()
        Dim decBal As Decimal = FnLeaveBalance(strUnqID, strEmpNo, strLevTyp, strDate)
        Dim dsBal As New DataSet
        Dim dtBal As DataTable = dsBal.Tables.Add("Table")
        dtBal.Columns.Add("BalDays", GetType(String))
        dtBal.Columns.Add("BalFrcDays", GetType(String))
        dtBal.Rows.Add(Math.Truncate(decBal).ToString(CultureInfo.InvariantCulture), (decBal - Math.Truncate(decBal)).ToString("0.##", CultureInfo.InvariantCulture))
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsBal))
    End Function
End Class
End Namespace
