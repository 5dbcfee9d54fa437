''' <summary>
''' The two employees the tax and loan screens' examples name, saved and approved through the employee
''' master screen: R1 (its example) and R2 (Anil Sharma, with the changes arrR2 besides); the next
''' queue entry is then 3.
''' </summary>
Public Module Employees
    Public Sub AddEmployees(ParamArray arrR2() As String)
        SaveApprovedEmployee()
        Approved("OM_EmpMaster", "empmaster_new.xml", {"evDateTime=20261215093500", "SAM_tEmpMaster/EmpNo=R2", "SAM_tEmpMaster/EmpName=Anil Sharma"}.Concat(arrR2).ToArray())
    End Sub
End Module
