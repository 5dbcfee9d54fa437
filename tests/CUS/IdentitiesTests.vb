Imports Xunit

''' <summary>
''' The identity type screen, clsCUSIdentities, through the start.
''' </summary>
Public Class IdentitiesTests
    ''' <summary>
    ''' Screen class name passed to every [Call] in this class.
    ''' </summary>
    Private Const Scr As String = "clsCUSIdentities"

    Public Sub New()
        ' Xunit makes a new instance for each test, so every test starts from FreshDB and never
        ' sees rows left by another test.
        FreshDB()
    End Sub

    ''' <summary>
    ''' With no arguments this is the maker's new entry from identities_new.xml. Each argument is a
    ''' name=value pair applied to that request. Element 1 of the reply holds the messages.
    ''' </summary>
    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("identities_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub NewIdentityApprovedAndFetched()
        ' A new entry answers P006 and only waits. The CHECKER's approval answers P003, and the
        ' query below then finds Approve Y.
        Assert.Equal("P006", MessageIDs(Save()(1)))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y", Query("SELECT Approve FROM CUS_tIdentities WHERE ShrtDescr = 'PAN'"))
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("identities_new.xml", "evOprtnTag=M", "CUS_tIdentities/Descr="))
        Assert.Equal("Permanent Account Number card", Field(arrRes(1), "CUS_tIdentities/Descr"))
    End Sub

    <Fact>
    Public Sub ShortDescriptionWaitingOrStoredIsRefused()
        Save()
        ' A second save of the still-waiting entry, differing only in evDateTime, is answered
        ' P009.
        Assert.Equal("P009", MessageIDs(Save("evDateTime=20261215093100")(1)))
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' After approval the same short description is refused outright: status 0 with V023. The
        ' count below shows CUS_tIdentities keeps its single row.
        Dim arrRes() As String = Save("evDateTime=20261215093200")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V023", MessageIDs(arrRes(1)))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM CUS_tIdentities"))
    End Sub

    <Fact>
    Public Sub SecondChangeReplacesTheWaitingOne()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Save("evOprtnTag=MC", "CUS_tIdentities/Descr=PAN card")
        ' With a change already waiting, a second MC answers P001. Its text is what the M fetch
        ' returns, while the stored Descr stays as approved.
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "CUS_tIdentities/Descr=PAN card 2")(1)))
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("identities_new.xml", "evOprtnTag=M", "CUS_tIdentities/Descr="))
        Assert.Equal("PAN card 2", Field(arrRes(1), "CUS_tIdentities/Descr"))
        Assert.Equal("Permanent Account Number card", Query("SELECT Descr FROM CUS_tIdentities"))
    End Sub
End Class
