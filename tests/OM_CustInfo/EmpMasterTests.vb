Imports Xunit

''' <summary>
''' The employee master screen, OM_EmpMaster, through the start.
''' </summary>
Public Class EmpMasterTests
    ''' <summary>
    ''' Screen class name passed as the first argument to every [Call] in this class.
    ''' </summary>
    Private Const Scr As String = "OM_EmpMaster"

    ''' <summary>
    ''' The assertions rely on a fresh database for each test: the first number fetched is R1, and
    ''' counts of 1 cover only this test's own saves.
    ''' </summary>
    Public Sub New()
        FreshDB()
    End Sub

    ''' <summary>
    ''' With no arguments this saves the example as a new record. Each arrSet entry is a path=value
    ''' override for the example request, and the last argument to [Call] is "false".
    ''' </summary>
    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("empmaster_new.xml", arrSet), "false")
    End Function

    Private Function Fetch(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnFetchFrmDB", Request("empmaster_new.xml", arrSet))
    End Function

    <Fact>
    Public Sub NewEmployeeWaitsIsApprovedAndFetched()
        Dim arrRes() As String = Save()
        Assert.Equal("-1|P020", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("N|EMPMST|R1|Meena Iyer", Query("SELECT e.Approve || '|' || u.MnuID || '|' || u.KeyVal FROM SAM_tEmpMaster e, TT_tUnAuth u"))
        ' Approval goes through the same FnSetToDB call with tag A, a different user (CHECKER) and
        ' the queue entry id 1. Afterwards Approve is Y and the queue is empty.
        arrRes = Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=1")
        Assert.Equal("-1|P003 P014", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("Y|0", Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM SAM_tEmpMaster"))
        ' Blank overrides for the name and language grid let the test check that the fetch refills
        ' them. Index 1 of the reply holds the XML that Field reads.
        Dim strReply As String = Fetch("evOprtnTag=M", "SAM_tEmpMaster/EmpName=", "TBLCONTROL/GrdLang_GrdXml=")(1)
        Assert.Equal("Meena Iyer", Field(strReply, "SAM_tEmpMaster/EmpName"))
        Assert.Contains("Language=""English""", Field(strReply, "TBLCONTROL/GrdLang_GrdXml"))
        Assert.Contains("Qualification=""B.Com""", Field(strReply, "TBLCONTROL/GrdQulification_GrdXml"))
    End Sub

    <Fact>
    Public Sub EmployeeNumberComesFromTheSequenceOfItsType()
        ' Each employee type has its own sequence: the default example gets prefix R,
        ' JewelAppraiser gets JA and Contract gets C. Saving R1 moves only R on to R2, so C still
        ' starts at C1.
        Assert.Equal("R1", Field(Fetch("evOprtnTag=N")(1), "SAM_tEmpMaster/EmpNo"))
        Assert.Equal("JA1", Field(Fetch("evOprtnTag=N", "SAM_tEmpMaster/EmpType=JewelAppraiser")(1), "SAM_tEmpMaster/EmpNo"))
        Save()
        Assert.Equal("R2", Field(Fetch("evOprtnTag=N")(1), "SAM_tEmpMaster/EmpNo"))
        Assert.Equal("C1", Field(Fetch("evOprtnTag=N", "SAM_tEmpMaster/EmpType=Contract")(1), "SAM_tEmpMaster/EmpNo"))
    End Sub

    <Fact>
    Public Sub StoredNumberIsRefusedAndUnknownNumberNotFound()
        Save()
        ' A second save of stored number R1 returns 0, even with a new timestamp and name. The two
        ' counts confirm that no row or queue entry was added.
        Assert.Equal("0", Save("evDateTime=20261215100000", "SAM_tEmpMaster/EmpName=Other Name")(0))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM SAM_tEmpMaster"))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
        ' Viewing an unknown number (R9) answers status 1 with V017. An empty number gets a reply
        ' that contains the text checked on the next line.
        Dim arrRes() As String = Fetch("evOprtnTag=V", "SAM_tEmpMaster/EmpNo=R9")
        Assert.Equal("1|V017", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Contains("Invalid Employee No", Fetch("evOprtnTag=V", "SAM_tEmpMaster/EmpNo=")(1))
    End Sub
End Class
