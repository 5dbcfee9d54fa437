Imports Xunit

''' <summary>
''' The employee career screen, OM_EmpCareer, through the start.
''' </summary>
Public Class EmpCareerTests
    Private Const Scr As String = "OM_EmpCareer"

    Public Sub New()
        FreshDB()
        ' Each test works on employee R1, who is saved and approved by SaveApprovedEmployee before
        ' the test runs.
        SaveApprovedEmployee()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("empcareer_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub CareerIsStoredFetchedAndChanged()
        Dim arrRes() As String = Save()
        ' The career is stored at once with status -1, and its first grid line becomes SlNo 1.
        Assert.Equal("-1|P020", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("Deccan Traders|2016-05-31", Query("SELECT Employer || '|' || ToDt FROM SAM_tEmpCareer WHERE EmpNo = 'R1' AND SlNo = 1"))
        Dim strGrid As String = "<NewDataSet><ITEMDET Employer=""Deccan Traders Ltd"" Designation=""Accountant"" FromDt=""2012-06-01"" ToDt=""2016-05-31"" Reason="""" /></NewDataSet>"
        ' The grid XML replaces the career lines as a whole; the changed employer name is then
        ' read back through the modify fetch.
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "TBLCONTROL/GrdExp_GrdXml=" & strGrid)(1)))
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("empcareer_new.xml", "evOprtnTag=M", "TBLCONTROL/GrdExp_GrdXml="))(1)
        Assert.Contains("Employer=""Deccan Traders Ltd""", Field(strReply, "TBLCONTROL/GrdExp_GrdXml"))
    End Sub

    <Fact>
    Public Sub CareerOfUnknownEmployeeRefusedAndNotFound()
        ' An unknown employee R9 is refused, and so is a second save of R1's career at another
        ' time.
        Assert.Equal("0", Save("TBLCONTROL/EmpNo=R9")(0))
        Save()
        Assert.Equal("0", Save("evDateTime=20261215100000")(0))
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("empcareer_new.xml", "evOprtnTag=V", "TBLCONTROL/EmpNo=R9"))
        ' A view for R9 answers with status 1 rather than 0.
        Assert.Equal("1|V017", arrRes(0) & "|" & MessageIDs(arrRes(1)))
    End Sub
End Class
