''' <summary>
''' The employee the employee screens' examples name (R1 of branch 01, examples/empmaster_new.xml),
''' saved and approved through the employee master screen.
''' </summary>
Public Module Employee
    Public Sub SaveApprovedEmployee()
        Approved("OM_EmpMaster", "empmaster_new.xml")
    End Sub
End Module
