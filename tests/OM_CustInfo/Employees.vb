''' <summary>
''' The two employees the tax and loan screens' examples name, saved and approved through the employee
''' master screen: R1 (its example) and R2 (Anil Sharma); the next queue entry is then 3.
''' </summary>
Public Module Employees
    Public Sub AddEmployees()
        SaveApprovedEmployee()
        Dim arrR2() As String = {"evDateTime=20261215093500", "SAM_tEmpMaster/EmpNo=R2", "SAM_tEmpMaster/EmpName=Anil Sharma"}
        [Call]("OM_EmpMaster", "FnSetToDB", Request("empmaster_new.xml", arrR2), "false")
        [Call]("OM_EmpMaster", "FnSetToDB", Request("empmaster_new.xml", arrR2.Concat({"evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=2"}).ToArray()), "false")
    End Sub
End Module
