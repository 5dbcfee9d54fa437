Imports Xunit

''' <summary>
''' The tax deduction details of a customer, OM_Cus_TaxDeduction, through the start.
''' </summary>
Public Class Cus_TaxDeductionTests
    ''' <summary>
    ''' Screen name passed to every [Call] in this class.
    ''' </summary>
    Private Const Scr As String = "OM_Cus_TaxDeduction"

    Public Sub New()
        FreshDB()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("cus_taxdeduction_new.xml", arrSet), "false")
    End Function

    Private Function Stored() As String
        ' Approval flag, change-pending flag and rate of customer 01/1, joined by spaces.
        Return Query("SELECT Approve || ' ' || SendToEdit || ' ' || TDSRate FROM CUS_tTaxDeduction WHERE BrID = '01' AND CusID = '1'")
    End Function

    <Fact>
    Public Sub DetailsAreStoredOnApproval()
        Dim arrRes() As String = Save("CUS_tCusMst/Form15GHDt=< 2026")
        Assert.Equal("-1|P006", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ' The first save waits: not approved, no change pending, rate 10.
        Assert.Equal("N N 10", Stored())
        ' Self-approval is refused (P008). The checker's approval (P003) sets Y and empties the
        ' queue.
        Assert.Equal("P008", MessageIDs(Save("evOprtnTag=A")(1)))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y N 10|0", Stored() & "|" & Query("SELECT COUNT(*) FROM TT_tUnAuth"))
        arrRes = Save("evOprtnTag=R", "evUsrId=CHECKER")
        ' Rejecting a record that is already approved fails with E001.
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ' A V fetch shows rate 10 with record status A.
        Dim strView As String = [Call](Scr, "FnFetchFrmDB", Request("cus_taxdeduction_new.xml", "evOprtnTag=V", "CUS_tCusMst/TDSRate="), "false")(1)
        Assert.Equal("10 A", Field(strView, "TDSRate") & " " & Field(strView, "EVRECSTATUS"))
    End Sub

    <Fact>
    Public Sub AChangeTakesEffectOnlyWhenApproved()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' An MC on an approved record gives P001, but the stored rate stays 10 and SendToEdit
        ' becomes Y.
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "CUS_tCusMst/TDSRate=20")(1)))
        Assert.Equal("Y Y 10", Stored())
        ' Queue key 2 holds the waiting change, whose rate is 20.
        Assert.Equal("20", Field([Call](Scr, "FnFetchFrmDB", Request("cus_taxdeduction_new.xml", "evOprtnTag=U", "TBLCONTROLDEF/HDU_PK_ID=2"), "false")(1), "TDSRate"))
        ' Rejecting the change clears SendToEdit and keeps rate 10.
        Assert.Equal("P004", MessageIDs(Save("evOprtnTag=R", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y N 10", Stored())
        Save("evOprtnTag=MC", "CUS_tCusMst/TDSRate=20")
        Save("evOprtnTag=A", "evUsrId=CHECKER", "CUS_tCusMst/TDSRate=20")
        Assert.Equal("Y N 20", Stored())
        ' This approval sends no rate, yet the stored rate becomes 30, the value of the waiting
        ' change.
        Save("evOprtnTag=MC", "CUS_tCusMst/TDSRate=30")
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("Y N 30", Stored())
    End Sub

    <Fact>
    Public Sub AChangeOnAMenuWithoutApprovalIsStoredAtOnce()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        ' A TT_tMenuApprv row with N for menu CUTDS makes the next change skip approval.
        Query("INSERT INTO TT_tMenuApprv VALUES ('CUTDS', 'N')")
        Dim arrRes() As String = Save("evOprtnTag=MC", "CUS_tCusMst/TDSRate=20")
        Assert.Equal("-1|P001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ' The change is stored at once with SendToEdit N, and nothing is queued.
        Assert.Equal("Y N 20|0", Stored() & "|" & Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub
End Class
