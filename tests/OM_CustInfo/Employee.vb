''' <summary>
''' The employee the employee screens' examples name (R1 of branch 01, examples/empmaster_new.xml),
''' saved and approved through the employee master screen.
''' </summary>
Public Module Employee
    Public Sub SaveApprovedEmployee()
        [Call]("OM_EmpMaster", "FnSetToDB", Request("empmaster_new.xml"), "false")
        [Call]("OM_EmpMaster", "FnSetToDB", Request("empmaster_new.xml", "evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=1"), "false")
    End Sub
End Module
