Imports Xunit

''' <summary>
''' The professional-tax screen, OM_ProfessionalTax, through the start.
''' </summary>
Public Class ProfessionalTaxTests
    Private Const Scr As String = "OM_ProfessionalTax"

    Public Sub New()
        FreshDB()
        AddEmployees()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("professionaltax_new.xml", arrSet), "false")
    End Function

    Private Function Fetch(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnFetchFrmDB", Request("professionaltax_new.xml", arrSet))
    End Function

    <Fact>
    Public Sub ScheduleSavedApprovedAndFetched()
        ' Blanking ProfTaxID shows the id a new record gets, ProfID1.
        Assert.Equal("ProfID1", Field(Fetch("evOprtnTag=N", "TBLCONTROL/ProfTaxID=")(1), "TBLCONTROL/ProfTaxID"))
        Assert.Equal("P020", MessageIDs(Save()(1)))
        ' The waiting schedule is read as queue entry 3, which is also the entry the approval
        ' below names.
        Assert.Equal("2400", Field(Fetch("evOprtnTag=U", "TBLCONTROLDEF/HDU_PK_ID=3", "TBLCONTROL/TaxAmount=")(1), "TBLCONTROL/TaxAmount"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=3")(1)))
        Dim arrRes() As String = Fetch("evOprtnTag=M", "TBLCONTROL/InstalAmount=")
        ' After approval the M fetch answers -1 with the instalment 200.
        Assert.Equal("-1|200", arrRes(0) & "|" & Field(arrRes(1), "TBLCONTROL/InstalAmount"))
        ' The next id moves on to ProfID2 once ProfID1 is taken.
        Assert.Equal("ProfID2", Field(Fetch("evOprtnTag=N")(1), "TBLCONTROL/ProfTaxID"))
    End Sub

    <Fact>
    Public Sub FailedChangeAndApprovalAreRefused()
        Save()
        ' A change of an id that does not exist answers 0.
        Assert.Equal("0", Save("evOprtnTag=MC", "TBLCONTROL/ProfTaxID=ProfID9")(0))
        Dim arrRes() As String = Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=3", "TBLCONTROL/ProfTaxID=ProfID9")
        ' Approving the unknown id is refused with E014, and the waiting entry from the first save
        ' stays in the queue.
        Assert.Equal("0|E014|1", arrRes(0) & "|" & MessageIDs(arrRes(1)) & "|" & Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ChangeWaitsUntilApprovalAppliesIt()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "TBLCONTROL/InstalAmount=250")(1)))
        ' While the change waits, a V fetch answers 1 and V017; Fetch is called twice, once for
        ' each part.
        Assert.Equal("1|V017", String.Join("|", Fetch("evOprtnTag=V")(0), MessageIDs(Fetch("evOprtnTag=V")(1))))
        Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROL/InstalAmount=250")
        ' The approval applies 250 to the one approved row rather than adding a second.
        Assert.Equal("Y 250", Query("SELECT group_concat(Approve || ' ' || InstalAmount, '|') FROM SAM_tEmpProfTax"))
        ' A second change and approval works the same way.
        Save("evOprtnTag=MC", "TBLCONTROL/InstalAmount=300")
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("Y 300", Query("SELECT group_concat(Approve || ' ' || InstalAmount, '|') FROM SAM_tEmpProfTax"))
    End Sub
End Class
