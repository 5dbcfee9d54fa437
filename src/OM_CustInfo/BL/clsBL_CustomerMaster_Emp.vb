Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_CustInfo
''' <summary>
''' The customer master's existence check as the employee exit screen (OM_EmpExit) uses it: that
''' screen's XML holds the exit (SAM_tEmpExit) instead of a customer.
''' </summary>
Partial Public Class clsBL_CustomerMaster
    Private Const ExitTable As String = "SAM_tEmpExit"

    ''' <summary>
    ''' True when strXML is the exit screen's.
    ''' </summary>
    Private Function FnIsEmpExit(ByVal strXML As String) As Boolean
        Return objTdll.FnXMLTableToDS(strXML, ExitTable).Tables(0).Rows.Count > 0
    End Function

    ''' <summary>
    ''' "-1" with the screen XML carrying V023 when the employee (EmpNo) has an exit stored; else "0".
    ''' </summary>
    Private Function FnChkEmpExit(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim objEmpNo As Object = objTdll.FnXMLTableToDS(strXML, ExitTable).Tables(0).Rows(0)("EmpNo")
        If objTxn.FuncExecScalar(strUnqID, "SELECT 1 FROM " & ExitTable & " WHERE EmpNo = @Emp", "@Emp", objEmpNo) Is Nothing Then Return DAComCon.FuncResult("0")
        Return DAComCon.FuncResult("-1", FnRefuse(strXML, "V023", "EmpNo")(1))
    End Function
End Class
End Namespace
