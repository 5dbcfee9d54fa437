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

    ''' <summary>
    ''' Request strFile asking for history 1 (H) with the customer tables the history view fills, on a
    ''' fresh database where customer 1 of the customer master was approved, changed (MemFatHusLName
    ''' Ravi Rao) and approved again, so its first version (Mohan Rao) is history 1.
    ''' </summary>
    Friend Shared Function HistoryRequest(ByVal strFile As String) As String
        Dim objCus As New Customers("OM_CustomerMaster", "customermaster_new.xml")
        objCus.Save("false")
        objCus.Approve("1")
        objCus.Save("false", "evOprtnTag=MC", "CUS_tCusMst/CusID=1", "TBLCONTROL/AutoNum=1", "CUS_tCusMst/CheckSum=Asao12051980F", "CUS_tCusMst/MemFatHusLName=Ravi Rao")
        objCus.Approve("1")
        Return Request(strFile, "evOprtnTag=H", "TBLCONTROLDEF/HDU_PK_ID=1").Replace("<ConstypeHdn />", "<ADDRESS /><ConstypeHdn />") _
            .Replace("<TBLOMTASK>", "<CUS_tGeneral><Detail_GrdXml /></CUS_tGeneral><CUS_tMemTypes><Description_GrdXml /></CUS_tMemTypes><TBLOMTASK>")
    End Function

    <Fact>
    Public Sub HistoryShowsTheReplacedCustomerWithItsAddress()
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", HistoryRequest("emplfc_new.xml"))
        Assert.Equal("-1|Mohan Rao", arrRes(0) & "|" & Field(arrRes(1), "CUS_tCusMst/MemFatHusLName"))
        Assert.Contains("12 Hill Road", Field(arrRes(1), "TBLCONTROL/ADDRESS"))
    End Sub
End Class
