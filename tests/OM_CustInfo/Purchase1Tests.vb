Imports Xunit

''' <summary>
''' The older asset purchase screen, OM_Purchase_1, through the start.
''' </summary>
Public Class Purchase1Tests
    Private Const Scr As String = "OM_Purchase_1"

    Public Sub New()
        FreshDB()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("purchase1_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub NewPurchaseIsApprovedAndGivesTheNextItsDefaults()
        Assert.Equal("P006", MessageIDs(Save()(1)))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("purchase1_new.xml", "evOprtnTag=N", "TBLCONTROL/PriceForQty=", "TBLCONTROL/DateOfPurchase="))(1)
        ' After one approved purchase the new-record fetch answers account 3, price 60000 and a
        ' purchase date, the blanked fields showing what the fetch fills in.
        Assert.Equal("3|60000|2026-01-01", Field(strReply, "TBLCONTROL/AccountID") & "|" & Field(strReply, "TBLCONTROL/PriceForQty") & "|" & Field(strReply, "TBLCONTROL/DateOfPurchase"))
        ' A change waits until its approval, after which SplRmk2 reads Moved on an approved row.
        Save("evOprtnTag=MC", "TBLCONTROL/SplRmk2=Moved")
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("Y|Moved", Query("SELECT Approve || '|' || SplRmk2 FROM FAM_tMasterCreation"))
    End Sub

    <Fact>
    Public Sub DraftIsStored()
        Dim arrRes() As String = Save("evOprtnTag=NF")
        Assert.Equal("-1|P005|1", arrRes(0) & "|" & MessageIDs(arrRes(1)) & "|" & Query("SELECT COUNT(*) FROM TT_tDraft"))
    End Sub

    <Fact>
    Public Sub DepreciationToDateIsNeverMoreThanTheCost()
        ' The saved purchase is installed decades back; the installation-date event then answers
        ' DEPRE 60000, the price the file's purchase carries, and no more.
        Save("TBLCONTROL/DateOfInstall=2000-01-01")
        Dim arrRes() As String = [Call](Scr, "FnCallFrmUIEvent", Request("purchase1_new.xml", "TBLCONTROL/DateOfInstall=2000-01-01"), "DateOfInstall", "onchange")
        Assert.Equal("-1|60000", arrRes(0) & "|" & Field(arrRes(1), "DEPRE"))
    End Sub
End Class
