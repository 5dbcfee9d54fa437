Imports Xunit

''' <summary>
''' The branch master screen, OM_BrMaster, through the start.
''' </summary>
Public Class BrMasterTests
    ''' <summary>
    ''' Screen name passed to every [Call] in this class.
    ''' </summary>
    Private Const Scr As String = "OM_BrMaster"

    Public Sub New()
        FreshDB()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("brmaster_new.xml", arrSet), "false")
    End Function

    Private Function Fetch(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnFetchFrmDB", Request("brmaster_new.xml", arrSet))
    End Function

    <Fact>
    Public Sub NewBranchIsStoredWithItsLimitsAndFetched()
        ' The N fetch proposes the next branch id from the sequence, here 1.
        Assert.Equal("1", Field(Fetch("evOprtnTag=N")(1), "TBLCONTROL/BranchId"))
        Dim arrRes() As String = Save()
        Assert.Equal("-1|P020", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ' The save stored the name, alternate id, category and hill allowance of branch 1.
        Assert.Equal("Hill Town|HT1|A|900", Query("SELECT BrName || '|' || AlterBrID || '|' || Category || '|' || MAxHillAllOff FROM SAM_tBrMst WHERE BrID = '1'"))
        ' The MC change is stored at once (P001). The M fetch blanks the two fields so that their
        ' stored values come back.
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "TBLCONTROL/HRAOff=20")(1)))
        Dim strReply As String = Fetch("evOprtnTag=M", "TBLCONTROL/Branch=", "TBLCONTROL/HRAOff=")(1)
        Assert.Equal("Hill Town|20", Field(strReply, "TBLCONTROL/Branch") & "|" & Field(strReply, "TBLCONTROL/HRAOff"))
    End Sub

    <Fact>
    Public Sub BranchIdIsTakenFromTheSequenceOnce()
        Save()
        ' After one save, the next proposed id is 2.
        Assert.Equal("2", Field(Fetch("evOprtnTag=N")(1), "TBLCONTROL/BranchId"))
        ' The same example saved again fails, and branch 1 keeps a single row.
        Assert.Equal("0", Save("evDateTime=20261215100000")(0))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM SAM_tBrMst WHERE BrID = '1'"))
        ' A V fetch of unknown branch 9 returns 1 together with V017.
        Dim arrRes() As String = Fetch("evOprtnTag=V", "TBLCONTROL/BranchId=9")
        Assert.Equal("1|V017", arrRes(0) & "|" & MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub UnknownConstitutionCodeIsRefused()
        ' An onblur on the constitution code checks the code at once: XX returns 0 with V002.
        Dim arrRes() As String = [Call](Scr, "FnCallFrmUIEvent", Request("brmaster_new.xml", "CUS_tCusMst/ConstCode=XX"), "TXTConstCode", "onblur")
        Assert.Equal("0|V002", arrRes(0) & "|" & MessageIDs(arrRes(1)))
    End Sub
End Class
