Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The work an employee did before joining (OM_EmpCareer): the rows of the screen's experience grid
''' (TBLCONTROL/GrdExp_GrdXml, ITEMDET rows Employer, Designation, FromDt, ToDt, Reason) in
''' SAM_tEmpCareer. The customer-master members the screen's copied code calls come from
''' clsDAL_CustomerMaster.
''' </summary>
Public Class clsDAL_EmpCareer
    Inherits clsDAL_CustomerMaster
    Private Const CareerTable As String = "SAM_tEmpCareer"

    ''' <summary>
    ''' The employee's previous employments, as grid rows; "0" when it has none.
    ''' </summary>
    Public Function FnEmpPrvExp(ByVal strUnqID As String, ByVal strEmpNo As String) As String()
        Return FnFetch(strUnqID, "SELECT SlNo, Employer, Designation, FromDt, ToDt, Reason FROM " & CareerTable & " WHERE EmpNo = @Emp ORDER BY SlNo", "@Emp", strEmpNo)
    End Function

    ''' <summary>
    ''' Stores the grid as the previous employments of a stored employee that has none yet: "-1"; "0"
    ''' when the employee is not stored or its career is stored already.
    ''' </summary>
    Public Function FnInsCareer(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpNo As String, ByVal strXML As String) As String()
        If Not FnEmpExists(strUnqID, strEmpNo) OrElse FnEmpPrvExp(strUnqID, strEmpNo)(0) = "-1" Then Return DAComCon.FuncResult("0")
        FnStoreGrid(strUnqID, strXML, "GrdExp_GrdXml", CareerTable, strEmpNo, strBrID)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Replaces the previous employments of a stored employee with the grid: "-1"; "0" when the employee
    ''' is not stored.
    ''' </summary>
    Public Function FnUpdateCareer(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpNo As String, ByVal strXML As String) As String()
        If Not FnEmpExists(strUnqID, strEmpNo) Then Return DAComCon.FuncResult("0")
        FnStoreGrid(strUnqID, strXML, "GrdExp_GrdXml", CareerTable, strEmpNo, strBrID)
        Return DAComCon.FuncResult("-1")
    End Function
End Class
End Namespace
