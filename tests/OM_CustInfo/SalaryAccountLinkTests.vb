Imports Xunit

''' <summary>
''' The salary account of an employee, OM_SalaryAccountLink, through the start (and, where the
''' screen reads what an earlier call left, on one screen object).
''' </summary>
Public Class SalaryAccountLinkTests
    Private Const Scr As String = "OM_SalaryAccountLink"
    Private Const File As String = "salaryacctlink_new.xml"

    Public Sub New()
        ' Each test starts from a fresh database; the one that needs state kept between calls
        ' holds its own screen object.
        FreshDB()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request(File, arrSet), "false")
    End Function

    Private Function Fetch(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnFetchFrmDB", Request(File, arrSet))
    End Function

    <Fact>
    Public Sub LinkIsStoredOnApprovalAndFetched()
        Dim arrRes() As String = Save()
        Assert.Equal("-1|P006", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ' The query joins the link with the queue, one row each, so the queue entry's key reads
        ' 01|E100|SB.
        Assert.Equal("N|01|E100|SB", Query("SELECT Approve || '|' || KeyVal FROM SAM_tSalaryAcctLink, TT_tUnAuth"))
        ' Approval under the request's own user answers P007 and leaves the link waiting with its
        ' queue entry.
        Assert.Equal("P007", MessageIDs(Save("evOprtnTag=A")(1)))
        Assert.Equal("N|1", Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM SAM_tSalaryAcctLink"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y|0", Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM SAM_tSalaryAcctLink"))
        arrRes = Fetch("evOprtnTag=M", "TBLCONTROL/AccountNo=", "TBLCONTROL/BusinessOperation=")
        ' The M fetch of the approved link fills the account number 01SB000123 and the business
        ' operation.
        Assert.Equal("-1|01SB000123|Salary credit", arrRes(0) & "|" & Field(arrRes(1), "TBLCONTROL/AccountNo") & "|" & Field(arrRes(1), "TBLCONTROL/BusinessOperation"))
    End Sub

    <Fact>
    Public Sub NewLinkIsRefusedWhileOneWaitsOrIsApproved()
        Save()
        Dim arrRes() As String = Fetch("evOprtnTag=N")
        ' A new record for the same key is refused with V017 while a link waits and with V027 once
        ' it is approved; another account type, CA, is allowed.
        Assert.Equal("0|V017", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        arrRes = Fetch("evOprtnTag=N")
        Assert.Equal("0|V027", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("-1", Fetch("evOprtnTag=N", "TBLCONTROL/AccountType=CA")(0))
    End Sub

    <Fact>
    Public Sub ChangeIsQueuedAndRejectedOnTheObjectThatFetchedIt()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "TBLCONTROL/AccountNo=01SB000999")(1)))
        ' The change is only queued: the stored account stays 01SB000123.
        Assert.Equal("01SB000123|1", Query("SELECT AcctId || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM SAM_tSalaryAcctLink"))
        Dim arrRes() As String = Save("evOprtnTag=R", "evUsrId=CHECKER")
        ' A reject through a separate call answers E001.
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ' One object first fetches queue entry 2 as the checker and then rejects it; that reject
        ' answers -1 with P004 and leaves the old account and no queue entry.
        Dim objScr As New WELNONO.OM_CustInfo.OM_SalaryAccountLink
        objScr.FnFetchFrmDB(Request(File, "evOprtnTag=U", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=2"))
        arrRes = objScr.FnSetToDB(Request(File, "evOprtnTag=R", "evUsrId=CHECKER", "Table/PrdID=LIFE", "Table/ProposalNo=PR7"), "false")
        Assert.Equal("-1|P004", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("01SB000123|0", Query("SELECT AcctId || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM SAM_tSalaryAcctLink"))
        Save("evOprtnTag=MC", "TBLCONTROL/AccountNo=01SB000999")
        ' A later change approves as usual and replaces the account with 01SB000999.
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.Equal("01SB000999|0", Query("SELECT AcctId || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM SAM_tSalaryAcctLink"))
        Save("evOprtnTag=MC", "TBLCONTROL/AccountNo=01SB000555")
        ' Deleting the waiting change withdraws it with P002, keeping the approved account
        ' 01SB000999 and an empty queue.
        arrRes = [Call](Scr, "FnDeleteFrmDB", Request(File, "evOprtnTag=D", "BRS_tInstEnt/PrdID=HL", "BRS_tInstEnt/AcctID=77"))
        Assert.Equal("-1|P002|01SB000999|0", arrRes(0) & "|" & MessageIDs(arrRes(1)) & "|" & Query("SELECT AcctId || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM SAM_tSalaryAcctLink"))
    End Sub

    <Fact>
    Public Sub InsuranceCompanyFillsTheProposalsInsurance()
        ' Links screen group SALLNK to INS and adds a company row for the link's key, so the event
        ' finds a period of 10 and a premium of 1200.
        Query("INSERT INTO TT_tScrGroup VALUES ('SALLNK', 'INS')")
        Query("INSERT INTO INS_tCompanyEnt VALUES ('01', 'E100', 'SB', 'INS', 'LIC', '10', '1.5', '1200')")
        Dim arrRes() As String = [Call](Scr, "FnCallFrmUIEvent", Request(File), "TXTInsuranceCompany", "onchange")
        Assert.Equal("-1|10|1200", arrRes(0) & "|" & Field(arrRes(1), "Table/InsurancePeriod") & "|" & Field(arrRes(1), "Table/Premium"))
        ' With proposal number SB2 the event answers 0 and V002.
        arrRes = [Call](Scr, "FnCallFrmUIEvent", Request(File, "Table/ProposalNo=SB2"), "TXTInsuranceCompany", "onchange")
        Assert.Equal("0|V002", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ' The event's connection and transaction are gone: the save can write.
        Assert.Equal("P006", MessageIDs(Save()(1)))
    End Sub
End Class
