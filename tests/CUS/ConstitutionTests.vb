Imports Xunit

''' <summary>
''' The constitution screen, clsCUSConstitution, through the start.
''' </summary>
Public Class ConstitutionTests
    Private Const Scr As String = "clsCUSConstitution"

    Public Sub New()
        FreshDB()
    End Sub

    ''' <summary>
    ''' Saves the constitution from constitution_new.xml, with each argument overriding one field;
    ''' with no arguments it uses the template's code PVT.
    ''' </summary>
    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("constitution_new.xml", arrSet), "false")
    End Function

    ''' <summary>
    ''' Delete sends operation D with the same template, so it aims at the same code as Save.
    ''' </summary>
    Private Function Delete() As String()
        Return [Call](Scr, "FnDeleteFrmDB", Request("constitution_new.xml", "evOprtnTag=D"))
    End Function

    <Fact>
    Public Sub NewConstitutionApprovedAndFetched()
        Dim arrRes() As String = Save()
        Assert.Equal("P006", MessageIDs(arrRes(1)))
        ' A new save already writes the row, with Approve N, before any approval.
        Assert.Equal("N", Query("SELECT Approve FROM CUS_tConstitution WHERE CONSTCODE = 'PVT'"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y", Query("SELECT Approve FROM CUS_tConstitution WHERE CONSTCODE = 'PVT'"))
        ' CONSTNAME is blanked, so the name checked next comes from the stored row.
        arrRes = [Call](Scr, "FnFetchFrmDB", Request("constitution_new.xml", "evOprtnTag=M", "CUS_tConstitution/CONSTNAME="))
        Assert.Equal("Private Limited Company", Field(arrRes(1), "CUS_tConstitution/CONSTNAME"))
    End Sub

    <Fact>
    Public Sub CodeWaitingOrStoredIsRefused()
        Save()
        ' While the code waits as new, a repeat save answers "0" with P009; once the code is
        ' approved the same save gets V023, and neither leaves a second row or a queue entry.
        Dim arrRes() As String = Save("evDateTime=20261215093100")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("P009", MessageIDs(arrRes(1)))
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("V023", MessageIDs(Save("evDateTime=20261215093200")(1)))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM CUS_tConstitution"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    <Fact>
    Public Sub WaitingNewRecordCannotBeOpenedButIsWithdrawnByDelete()
        Save()
        ' A code waiting as new cannot be opened for change (V017), but Delete withdraws it with
        ' P002, removing both the row and its approval-queue entry.
        Assert.Equal("V017", MessageIDs([Call](Scr, "FnFetchFrmDB", Request("constitution_new.xml", "evOprtnTag=M"))(1)))
        Assert.Equal("P002", MessageIDs(Delete()(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM CUS_tConstitution"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    <Fact>
    Public Sub WaitingChangeBlocksDelete()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Save("evOprtnTag=MC", "CUS_tConstitution/CONSTNAME=Pvt Ltd")
        ' With a change waiting, Delete returns no message IDs and the row stays at M; after the
        ' change is rejected, the same Delete succeeds.
        Assert.Equal("", MessageIDs(Delete()(1)))
        Assert.Equal("M", Query("SELECT Approve FROM CUS_tConstitution"))
        Save("evOprtnTag=R", "evUsrId=CHECKER")
        Assert.Equal("P002", MessageIDs(Delete()(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM CUS_tConstitution"))
    End Sub

    <Fact>
    Public Sub WaitingChangeIsNotDeletedAndItsApprovalStoresIt()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Save("evOprtnTag=MC", "CUS_tConstitution/CONSTNAME=Pvt Ltd")
        Assert.Equal("0", Delete()(0))
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("Pvt Ltd|Y", Query("SELECT CONSTNAME || '|' || Approve FROM CUS_tConstitution"))
    End Sub

    <Fact>
    Public Sub StatusIsThatOfTheScreensOwnMenu()
        ' HUF is saved and approved here, then another screen saves a record with the short
        ' description HUF that waits for approval; the fetch still reports A, so the status
        ' reflects only this screen's own menu.
        Save("CUS_tConstitution/CONSTCODE=HUF")
        Save("evOprtnTag=A", "evUsrId=CHECKER", "CUS_tConstitution/CONSTCODE=HUF")
        [Call]("clsCUSPrefInvestments", "FnSetToDB", Request("prefinv_new.xml", "CUS_tPrefInvestments/InvShrtDescr=HUF"), "false")
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("constitution_new.xml", "evOprtnTag=M", "CUS_tConstitution/CONSTCODE=HUF"))
        Assert.Equal("A", Field(arrRes(1), "ENTITY/EVRECSTATUS"))
        ' After a change is saved on this screen, view (V) reports U for the same code.
        Save("evOprtnTag=MC", "CUS_tConstitution/CONSTCODE=HUF", "CUS_tConstitution/CONSTNAME=Hindu family")
        arrRes = [Call](Scr, "FnFetchFrmDB", Request("constitution_new.xml", "evOprtnTag=V", "CUS_tConstitution/CONSTCODE=HUF"))
        Assert.Equal("U", Field(arrRes(1), "ENTITY/EVRECSTATUS"))
    End Sub

    <Fact>
    Public Sub RejectedChangeLeavesTheApprovedStamp()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' The rejected change carried its own evLogDt, yet the assertion finds LstModBy still
        ' MAKER and the date the approval wrote, so a reject leaves the stamp untouched.
        Save("evOprtnTag=MC", "evLogDt=2026-12-20", "CUS_tConstitution/CONSTNAME=Pvt Ltd")
        Save("evOprtnTag=R", "evUsrId=CHECKER")
        Assert.Equal("Y|MAKER|2026-12-15", Query("SELECT Approve || '|' || LstModBy || '|' || LstModDt FROM CUS_tConstitution"))
    End Sub
End Class
