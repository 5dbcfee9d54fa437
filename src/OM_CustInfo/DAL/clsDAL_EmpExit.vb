Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The exit of an employee (OM_EmpExit), kept in SAM_tEmpExit by EmpNo and EmpExitID ("EXID" + the
''' sequence ExID) with the branch of the screen's TBLCONTROL/BranchId. The customer-master members
''' the screen's copied code calls come from clsDAL_CustomerMaster.
''' </summary>
Public Class clsDAL_EmpExit
    Inherits clsDAL_CustomerMaster
    Private Const ExitTable As String = "SAM_tEmpExit"

    ''' <summary>
    ''' The SAM_tEmpExit row of the screen XML, with BranchId.
    ''' </summary>
    Private Function FnExitRow(ByVal strXML As String, ByVal strEmpNo As String, ByVal strExitID As String) As DataRow
        Dim drExit As DataRow = FnScreenRow(strXML, ExitTable)
        If Not drExit.Table.Columns.Contains("BranchId") Then drExit.Table.Columns.Add("BranchId", GetType(String))
        drExit("BranchId") = FnScreenRow(strXML, "TBLCONTROL")("BranchId")
        drExit("EmpNo") = strEmpNo
        drExit("EmpExitID") = strExitID
        Return drExit
    End Function

    ''' <summary>
    ''' The termination of the employee (TerminDt, TerminMode, TerminBenefitPay, PayDt), by exit id, or
    ''' its last one when strExitID is empty; "0" when there is none.
    ''' </summary>
    Public Function FnFetchExtDetl(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strExitID As String) As String()
        Return FnFetch(strUnqID, "SELECT EmpExitID, TerminDt, TerminMode, TerminBenefitPay, PayDt FROM " & ExitTable & " WHERE EmpNo = @Emp AND (@Exit = '' OR EmpExitID = @Exit) ORDER BY rowid DESC LIMIT 1",
                        "@Emp", strEmpNo, "@Exit", strExitID)
    End Function

    ''' <summary>
    ''' Stores the exit of a stored employee that has none yet, taking its number into the sequence ExID:
    ''' "-1"; "0" when the employee is not stored or already has an exit.
    ''' </summary>
    Public Function FnInsExit(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strExitID As String, ByVal strXML As String) As String()
        If Not FnEmpExists(strUnqID, strEmpNo) OrElse FnFetchExtDetl(strUnqID, strEmpNo, "")(0) = "-1" Then Return DAComCon.FuncResult("0")
        FnTakeNumber(strUnqID, strExitID, "EXID", "ExID")
        objTxn.FuncInsertRow(strUnqID, ExitTable, FnExitRow(strXML, strEmpNo, strExitID))
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Changes the stored exit to the screen's values: "-1"; "0" when it is not stored.
    ''' </summary>
    Public Function FnUpdateExit(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strExitID As String, ByVal strXML As String) As String()
        Return DAComCon.FuncResult(If(objTxn.FuncUpdateRow(strUnqID, ExitTable, FnExitRow(strXML, strEmpNo, strExitID), "EmpNo, EmpExitID") > 0, "-1", "0"))
    End Function
End Class
End Namespace
