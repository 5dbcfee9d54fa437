Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The pay master of an employee (OM_PayMst), in PAY_tPayMst, one record per EmpNo of an employee of
''' SAM_tEmpMaster: pay scale, monthly basic pay, allowances, the deductions and their value dates.
''' A new or changed record waits for approval (Approve "N") and is in force once approved ("Y").
''' </summary>
Public Class clsDAL_PayMst
    Inherits clsDAL_PayBase

    ''' <summary>
    ''' "-1" with DataSet XML whose first cell is "Y" when employee strEmpNo has a pay master (approved
    ''' or waiting), else "N".
    ''' </summary>
    Public Function Fnvalidpay(ByVal strUnqID As String, ByVal strEmpNo As String) As String()
        Return FnFetch(strUnqID, "SELECT CASE WHEN EXISTS (SELECT 1 FROM PAY_tPayMst WHERE EmpNo = @Emp) THEN 'Y' ELSE 'N' END AS PayExists", "@Emp", strEmpNo)
    End Function

    ''' <summary>
    ''' The pay master of employee strEmpNo of branch strBrID (its columns, the screen's DBsic as
    ''' BasicDetl); "0" when there is none.
    ''' </summary>
    Public Function FnSelPayDetl(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strBrID As String) As String()
        Return FnFetch(strUnqID, "SELECT * FROM PAY_tPayMst WHERE EmpNo = @Emp AND BranchID = @Br", "@Emp", strEmpNo, "@Br", strBrID)
    End Function

    ''' <summary>
    ''' Stores the pay master of the screen XML (TBLCONTROL; DBsic as BasicDetl) for employee strEmpNo
    ''' of branch strBrID, new or replacing the stored one, as waiting for approval (a change of an
    ''' approved record is in force again once approved): "-1"; "0" when strEmpNo is not an employee
    ''' of that branch.
    ''' </summary>
    Public Function FnInsPayMst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpNo As String, ByVal strXML As String) As String()
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tEmpMaster WHERE EmpNo = @Emp AND BranchId = @Br", "@Emp", strEmpNo, "@Br", strBrID)) = 0 Then Return DAComCon.FuncResult("0")
        Dim drPay As DataRow = FnXMLRow(strXML, "TBLCONTROL", "EmpNo", strEmpNo, "BranchID", strBrID, "Approve", "N")
        If drPay.Table.Columns.Contains("DBsic") Then drPay.Table.Columns("DBsic").ColumnName = "BasicDetl"
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM PAY_tPayMst WHERE EmpNo = @Emp", "@Emp", strEmpNo)
        objTxn.FuncInsertRow(strUnqID, "PAY_tPayMst", drPay)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Approves the waiting pay master of employee strEmpNo of branch strBrID (strXML is not read):
    ''' "-1"; "0" when none waits.
    ''' </summary>
    Public Function FnAppPayMst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpNo As String, ByVal strXML As String) As String()
        Return FnDone(objTxn.FuncExecNonQuery(strUnqID, "UPDATE PAY_tPayMst SET Approve = 'Y' WHERE EmpNo = @Emp AND BranchID = @Br AND Approve = 'N'", "@Emp", strEmpNo, "@Br", strBrID))
    End Function
End Class
End Namespace
