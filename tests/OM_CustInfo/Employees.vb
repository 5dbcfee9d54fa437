''' <summary>
''' The employees the tax and loan screens' requests name, as the employee screen stores them once approved.
''' </summary>
Public Module Employees
    Public Sub AddEmployees()
        Query("INSERT INTO SAM_tEmpMaster (EmpNo, BranchId, EmpName, Approve) VALUES ('E001', '01', 'Anil Sharma', 'Y'), ('E002', '01', 'Meena Iyer', 'Y')")
    End Sub
End Module
