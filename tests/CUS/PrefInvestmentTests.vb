Imports Xunit

''' <summary>
''' The preferred investment screen, clsCUSPrefInvestments, through the start.
''' </summary>
Public Class PrefInvestmentTests
    ''' <summary>
    ''' Screen class name passed to every [Call] in this class.
    ''' </summary>
    Private Const Scr As String = "clsCUSPrefInvestments"

    Public Sub New()
        FreshDB()
    End Sub

    ''' <summary>
    ''' With no arguments this saves the maker's new record from prefinv_new.xml. Each name=value
    ''' argument adjusts that request.
    ''' </summary>
    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("prefinv_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub NewRecordIsStoredOnApprovalAndFetched()
        ' Approval by CHECKER stores the record with Approve Y, and the fetch reads it back. The
        ' count of 0 shows approval leaves TT_tUnAuth empty.
        Assert.Equal("P006", MessageIDs(Save()(1)))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("prefinv_new.xml", "evOprtnTag=M", "CUS_tPrefInvestments/InvDescr="))
        Assert.Equal("Fixed deposits", Field(arrRes(1), "CUS_tPrefInvestments/InvDescr"))
        Assert.Equal("Y", Field(arrRes(1), "CUS_tPrefInvestments/Approve"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ShortDescriptionWaitingOrTakenIsRefused()
        Save()
        ' The repeat differs only in evDateTime and gets P009 while the first save waits.
        Assert.Equal("P009", MessageIDs(Save("evDateTime=20261215100000")(1)))
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' Even with a different InvDescr, the approved short description is refused: status 0 with
        ' V023. The stored row keeps Fixed deposits.
        Dim arrRes() As String = Save("evDateTime=20261215110000", "CUS_tPrefInvestments/InvDescr=Other")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V023", MessageIDs(arrRes(1)))
        Assert.Equal("Fixed deposits", Query("SELECT InvDescr FROM CUS_tPrefInvestments"))
    End Sub

    <Fact>
    Public Sub UnknownShortDescriptionCannotBeOpened()
        ' No record was ever saved, so opening for change answers 0 with V025.
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("prefinv_new.xml", "evOprtnTag=M"))
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V025", MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub QueueEntryOrVersionThatIsNotThereAnswersZero()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' After a single approval, both tag U and tag H looked up by HDU_PK_ID 1 answer 0.
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("prefinv_new.xml", "evOprtnTag=U", "TBLCONTROLDEF/HDU_PK_ID=1"))
        Assert.Equal("0", arrRes(0))
        arrRes = [Call](Scr, "FnFetchFrmDB", Request("prefinv_new.xml", "evOprtnTag=H", "TBLCONTROLDEF/HDU_PK_ID=1"))
        Assert.Equal("0", arrRes(0))
    End Sub

    <Fact>
    Public Sub UnknownShortDescriptionIsNotChanged()
        ' An MC for a record never stored returns 0 with E001 and leaves TT_tUnAuth empty.
        Dim arrRes() As String = Save("evOprtnTag=MC")
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ChangeIsStoredOnlyOnApprovalAndRejectKeepsTheRecord()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' A waiting change marks the stored row Approve M but leaves InvDescr unchanged. Reject
        ' answers P004 and restores Y with the old text. Only an approved change replaces the
        ' text, and the previous version then appears in CUS_tPrefInvestments_H.
        Save("evOprtnTag=MC", "CUS_tPrefInvestments/InvDescr=Term deposits")
        Assert.Equal("Fixed deposits|M", Query("SELECT InvDescr || '|' || Approve FROM CUS_tPrefInvestments"))
        Assert.Equal("P004", MessageIDs(Save("evOprtnTag=R", "evUsrId=CHECKER")(1)))
        Assert.Equal("Fixed deposits|Y", Query("SELECT InvDescr || '|' || Approve FROM CUS_tPrefInvestments"))
        Save("evOprtnTag=MC", "CUS_tPrefInvestments/InvDescr=Term deposits")
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("Term deposits|Y", Query("SELECT InvDescr || '|' || Approve FROM CUS_tPrefInvestments"))
        Assert.Equal("Fixed deposits", Query("SELECT InvDescr FROM CUS_tPrefInvestments_H"))
    End Sub

    <Fact>
    Public Sub RejectLeavesTheApprovedRecordAndHistoryHoldsTheApprovedVersion()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' COALESCE keeps a NULL LstModBy or LstModDt from turning the whole || concatenation into
        ' NULL. A never-modified row therefore reads Y|N||.
        Const Stamp As String = "SELECT Approve || '|' || SendToEdit || '|' || COALESCE(LstModBy, '') || '|' || COALESCE(LstModDt, '') FROM "
        Save("evOprtnTag=MC", "evLogDt=2026-12-20", "CUS_tPrefInvestments/InvDescr=Term deposits")
        Save("evOprtnTag=R", "evUsrId=CHECKER")
        ' After the reject, the stamp is still Y|N||. The rejected change's evLogDt 2026-12-20
        ' never reaches the row.
        Assert.Equal("Y|N||", Query(Stamp & "CUS_tPrefInvestments"))
        Save("evOprtnTag=MC", "evLogDt=2026-12-21", "CUS_tPrefInvestments/InvDescr=Term deposits")
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' History keeps the version as it was before the change, with no modifier. The live row
        ' takes MAKER and the approved change's evLogDt 2026-12-21.
        Assert.Equal("Y|N||", Query(Stamp & "CUS_tPrefInvestments_H"))
        Assert.Equal("Y|N|MAKER|2026-12-21", Query(Stamp & "CUS_tPrefInvestments"))
    End Sub
End Class
