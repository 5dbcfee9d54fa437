Imports Xunit

''' <summary>
''' The constituent screen, clsOM_CUSConstituent, through the start.
''' </summary>
Public Class ConstituentTests
    ''' <summary>
    ''' Screen class name handed to every call; the tests reach the screen only through this name
    ''' and the requests built from constituent_new.xml.
    ''' </summary>
    Private Const Scr As String = "clsOM_CUSConstituent"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so FreshDB runs before every test and the counts
    ''' asserted below start from what that test saves.
    ''' </summary>
    Public Sub New()
        FreshDB()
    End Sub

    ''' <summary>
    ''' Each "path=value" in arrSet overrides one field of the template request, and "false" goes to
    ''' the method's remaining argument; with no arguments this is the maker's first save of a new
    ''' record.
    ''' </summary>
    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("constituent_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub NewRecordIsStoredOnApprovalAndFetched()
        Assert.Equal("P006", MessageIDs(Save()(1)))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        ' ConsName is blanked in the request, so the name asserted next can only have come from
        ' the stored record.
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("constituent_new.xml", "evOprtnTag=M", "CUS_tConstituent/ConsName="))
        Assert.Equal("Individual", Field(arrRes(1), "CUS_tConstituent/ConsName"))
        Assert.Equal("Y", Field(arrRes(1), "CUS_tConstituent/Approve"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    <Fact>
    Public Sub CodeWaitingOrTakenIsRefused()
        Save()
        ' A second new save of a code that is still waiting is refused with P009; evDateTime is
        ' changed so the request is not identical to the first.
        Assert.Equal("P009", MessageIDs(Save("evDateTime=20261215100000")(1)))
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' Once the code is approved, a new save with another name answers "0" with V023, and the
        ' stored name stays unchanged.
        Dim arrRes() As String = Save("evDateTime=20261215110000", "CUS_tConstituent/ConsName=Other")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V023", MessageIDs(arrRes(1)))
        Assert.Equal("Individual", Query("SELECT ConsName FROM CUS_tConstituent"))
    End Sub

    <Fact>
    Public Sub UnknownCodeCannotBeOpened()
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("constituent_new.xml", "evOprtnTag=M"))
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V025", MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub UnknownCodeIsNotChanged()
        ' A change (MC) to a code that was never stored answers "0" with E001 and queues nothing.
        Dim arrRes() As String = Save("evOprtnTag=MC")
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ChangeIsStoredOnlyOnApprovalAndRejectKeepsTheRecord()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' A waiting change does not touch the stored name; it only moves Approve to M, and
        ' rejecting it with R puts Approve back to Y.
        Save("evOprtnTag=MC", "CUS_tConstituent/ConsName=Person")
        Assert.Equal("Individual|M", Query("SELECT ConsName || '|' || Approve FROM CUS_tConstituent"))
        Assert.Equal("P004", MessageIDs(Save("evOprtnTag=R", "evUsrId=CHECKER")(1)))
        Assert.Equal("Individual|Y", Query("SELECT ConsName || '|' || Approve FROM CUS_tConstituent"))
        Save("evOprtnTag=MC", "CUS_tConstituent/ConsName=Person")
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' Only an approved change writes the new name, and the previous version is kept in
        ' CUS_tConstituent_H.
        Assert.Equal("Person|Y", Query("SELECT ConsName || '|' || Approve FROM CUS_tConstituent"))
        Assert.Equal("Individual", Query("SELECT ConsName FROM CUS_tConstituent_H"))
    End Sub
End Class
