Imports Xunit

''' <summary>
''' The image type screen, clsCUSImages, through the start.
''' </summary>
Public Class ImagesTests
    ''' <summary>
    ''' Screen class name passed to every [Call] in this class.
    ''' </summary>
    Private Const Scr As String = "clsCUSImages"

    Public Sub New()
        ' A new instance per test means each test starts from FreshDB.
        FreshDB()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("images_new.xml", arrSet), "false")
    End Function

    ''' <summary>
    ''' Returns the whole reply. Element 0 is the status and element 1 the messages, as
    ''' OnlyAStoredImageTypeOpensForChange checks.
    ''' </summary>
    Private Function Fetch(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnFetchFrmDB", Request("images_new.xml", arrSet))
    End Function

    <Fact>
    Public Sub NewImageTypeApprovedAndFetched()
        ' P006 on the maker's save, then P003 on the CHECKER's approval, after which the SIGN row
        ' reads Approve Y.
        Assert.Equal("P006", MessageIDs(Save()(1)))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y", Query("SELECT Approve FROM CUS_tImg WHERE ImgType = 'SIGN'"))
        Assert.Equal("Specimen signature", Field(Fetch("evOprtnTag=M", "CUS_tImg/ImgDescr=")(1), "CUS_tImg/ImgDescr"))
    End Sub

    <Fact>
    Public Sub ImageTypeWaitingOrStoredIsRefused()
        Save()
        ' The repeat differs only in evDateTime and gets P009 while the first save waits. Once
        ' approved, the same type is refused with V023, and CUS_tImg keeps one row.
        Assert.Equal("P009", MessageIDs(Save("evDateTime=20261215093100")(1)))
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("V023", MessageIDs(Save("evDateTime=20261215093200")(1)))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM CUS_tImg"))
    End Sub

    <Fact>
    Public Sub OnlyAStoredImageTypeOpensForChange()
        ' With nothing saved, M answers V025. After a save that only waits, it answers status 0
        ' with V017.
        Assert.Equal("V025", MessageIDs(Fetch("evOprtnTag=M")(1)))
        Save()
        Dim arrRes() As String = Fetch("evOprtnTag=M")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V017", MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub UnknownImageTypeIsNotChangedAndAMissingDraftAnswers0()
        ' An MC for a type never stored returns 0 with E001 and queues nothing. Asking for draft 1
        ' when none was saved also answers 0.
        Dim arrRes() As String = Save("evOprtnTag=MC")
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
        Assert.Equal("0", Fetch("evOprtnTag=G", "TBLCONTROLDEF/HDU_PK_ID=1")(0))
    End Sub
End Class
