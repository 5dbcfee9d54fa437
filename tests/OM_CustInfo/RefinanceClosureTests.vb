Imports Xunit

''' <summary>
''' The closure of a refinance claim, OM_RefinanceClosure, through the start: claim 1 of refinance
''' RF100 on account 1 for 250000.
''' </summary>
Public Class RefinanceClosureTests
    Private Const Scr As String = "OM_RefinanceClosure"

    Public Sub New()
        FreshDB()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        ' Unlike the other screens' helpers, Save passes no "false" argument to FnSetToDB.
        Return [Call](Scr, "FnSetToDB", Request("refinanceclosure_new.xml", arrSet))
    End Function

    Private Function Fetch(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnFetchFrmDB", Request("refinanceclosure_new.xml", arrSet))
    End Function

    Private Sub ProcessClaim()
        ' Pressing the claim-process button with a new-record tag prepares the claim; each test
        ' starts with it and needs -1.
        Dim arrRes() As String = [Call](Scr, "FnCallFrmUIEvent", Request("refinanceclosure_new.xml", "evOprtnTag=N"), "BTNClaimProcess", "ServerClick")
        Assert.Equal("-1", arrRes(0))
    End Sub

    <Fact>
    Public Sub ClaimIsClosedOnApproval()
        ProcessClaim()
        ' The M fetch totals the processed claim at 250000.
        Assert.Equal("250000", Field(Fetch("evOprtnTag=M")(1), "TTNTotAmt"))
        Dim strSaved As String = Save()(1)
        Assert.Equal("P020 Record created", MessageIDs(strSaved) & " " & Field(strSaved, "ERRMSG//MSGVALUE"))
        ' The checker's U fetch of queue entry 1 reads record status U.
        Assert.Equal("U", Field(Fetch("evOprtnTag=U", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=1")(1), "EVRECSTATUS"))
        Dim arrV() As String = Fetch("evOprtnTag=V")
        Assert.Equal("-1 250000", arrV(0) & " " & Field(arrV(1), "TTNTotAmt"))
        ' Saving leaves the claim open; Closed turns Y only on approval.
        Assert.Equal("N", Query("SELECT Closed FROM SAM_tClaim"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y|0", Query("SELECT Closed || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM SAM_tClaim"))
        ' The history of queue entry 1 keeps the claim amount after approval.
        Assert.Equal("250000", Field(Fetch("evOprtnTag=H", "TBLCONTROLDEF/HDU_PK_ID=1")(1), "ClaimAmt"))
    End Sub

    <Fact>
    Public Sub AClaimIsClosedOnce()
        ProcessClaim()
        Save()
        ' For refinance RF200 the new-record fetch proposes account 2, claim 2; it is fetched
        ' twice, once per field.
        Assert.Equal("2 2", Field(Fetch("evOprtnTag=N", "SAM_tClaim/RefiId=RF200")(1), "RefiAc") & " " & Field(Fetch("evOprtnTag=N", "SAM_tClaim/RefiId=RF200")(1), "ClaimNo"))
        Dim arrRes() As String = Save()
        ' Saving the same claim again answers 1 with V023.
        Assert.Equal("1|V023", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ' An approval naming claim 9, which does not exist, answers E014.
        Assert.Equal("E014", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER", "SAM_tClaim/ClaimNo=9")(1)))
        Assert.Equal("P004", MessageIDs(Save("evOprtnTag=R", "evUsrId=CHECKER")(1)))
        ' The reject withdraws the waiting closure: the claim stays open and the queue empties.
        Assert.Equal("N|0", Query("SELECT Closed || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM SAM_tClaim"))
    End Sub

    <Fact>
    Public Sub AStepThatChangesNothingAnswersFailure()
        ProcessClaim()
        Save()
        ' A change with nothing new answers 1.
        Assert.Equal("1", Save("evOprtnTag=MC")(0))
        Dim arrRes() As String = Save("evOprtnTag=A", "evUsrId=CHECKER", "SAM_tClaim/ClaimNo=9")
        Assert.Equal("0|E014", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Save("evOprtnTag=R", "evUsrId=CHECKER")
        arrRes = Save("evOprtnTag=R", "evUsrId=CHECKER")
        ' Once the closure is rejected, a second reject finds nothing and answers 0 with E001.
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
    End Sub
End Class
