''' <summary>
''' The employees the tax and loan screens' requests name, as the employee screen stores them once approved.
''' </summary>
Public Module Employees
    Public Sub AddEmployees()
        Query("INSERT INTO SAM_tEmpMaster (EmpNo, BranchId, EmpName, Approve) VALUES ('R1', '01', 'Meena Iyer', 'Y'), ('R2', '01', 'Anil Sharma', 'Y')")
    End Sub
End Module
