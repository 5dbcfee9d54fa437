Imports Xunit

''' <summary>
''' The leave-fare claims of employees, OM_EmpLFC, through the start; the leave they surrender counts
''' in the leave balance of OM_EmpLeave.
''' </summary>
Public Class EmpLFCTests
    Private Const Scr As String = "OM_EmpLFC"

    Public Sub New()
        FreshDB()
        EmpLeaveTests.ApprovedGrant()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("emplfc_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub ClaimIsSavedWithTheLeaveBalanceAndShown()
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("emplfc_new.xml", "evOprtnTag=N"))(1)
        Assert.Equal("30 LFC1", Field(strReply, "EMPLFC/Balance") & " " & Field(strReply, "EMPLFC/BenefitID"))
        Assert.Equal("-1", Save()(0))
        Assert.Equal("-1", Save("evOprtnTag=MC", "EMPLFC/LTAAmt=5400")(0))
        strReply = [Call](Scr, "FnFetchFrmDB", Request("emplfc_new.xml", "evOprtnTag=V", "EMPLFC/LTAAmt="))(1)
        Assert.Equal("5400 Kochi", Field(strReply, "EMPLFC/LTAAmt") & " " & Field(strReply, "EMPLFC/LFCToPlc"))
        Assert.Equal("LFC2", Field([Call](Scr, "FnFetchFrmDB", Request("emplfc_new.xml", "evOprtnTag=N"))(1), "EMPLFC/BenefitID"))
        Dim arrRes() As String = Save()
        Assert.Equal("0 P020", arrRes(0) & " " & MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub SurrenderedDaysCountAsTakenFromTheirDate()
        Save()
        Assert.Equal("20", Field([Call](Scr, "FnFetchFrmDB", Request("emplfc_new.xml", "evOprtnTag=N"))(1), "EMPLFC/Balance"))
        Assert.Equal("20", Field([Call]("OM_EmpLeave", "FnFetchFrmDB", Request("empleave_new.xml", "evOprtnTag=N"))(1), "SAM_tEmpLeave/BalDays"))
        Assert.Equal("30", Field([Call]("OM_EmpLeave", "FnFetchFrmDB", Request("empleave_new.xml", "evOprtnTag=N", "SAM_tEmpLeave/BalDt=2026-04-30"))(1), "SAM_tEmpLeave/BalDays"))
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("emplfc_new.xml", "evOprtnTag=M", "EMPLFC/BenefitID=LFC9"))
        Assert.Equal("1 V017", arrRes(0) & " " & MessageIDs(arrRes(1)))
    End Sub
End Class
