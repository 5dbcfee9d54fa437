Imports Xunit

''' <summary>
''' The renewal screen, OM_RenewalDetails, through the start.
''' </summary>
Public Class RenewalDetailsTests
    Private Const Scr As String = "OM_RenewalDetails"

    Public Sub New()
        FreshDB()
    End Sub

    Private Function Run(ByVal strMethod As String, ByVal strTag As String, ParamArray arrSet() As String) As String()
        ' Every call goes through Job with the method name and operation tag; arrSet holds the
        ' remaining settings.
        Return Job(Scr, "renewal_new.xml", strMethod, strTag, arrSet)
    End Function

    <Fact>
    Public Sub RenewalSavedApprovedAndFetched()
        Assert.Equal("P006", MessageIDs(Run("FnSetToDB", "NC")(1)))
        ' An approval by the request's own user answers P008 and changes nothing: the renewal
        ' stays N and no account is opened in INT_tAcctMst.
        Assert.Equal("P008", MessageIDs(Run("FnSetToDB", "A")(1)))
        Assert.Equal("N|0", Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM INT_tAcctMst) FROM FAM_tRenewal"))
        Assert.Equal("P003", MessageIDs(Run("FnSetToDB", "A", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y", Query("SELECT Approve FROM FAM_tRenewal WHERE AccountID = '100'"))
        ' Approving an approved renewal again answers P014.
        Assert.Equal("P014", MessageIDs(Run("FnSetToDB", "A", "evUsrId=CHECKER")(1)))
        Dim arrRes() As String = Run("FnFetchFrmDB", "V", "FAM_tRenewal/TransferAmt=")
        Assert.Equal("-1", arrRes(0))
        ' The V fetch fills the blanked transfer amount, 10000.
        Assert.Equal("10000", Field(arrRes(1), "FAM_tRenewal/TransferAmt"))
    End Sub

    <Fact>
    Public Sub RenewalOpensTheNewAccountNumberedFromTheProductsSequence()
        ' The first new account number proposed is 1.
        Assert.Equal("1", Field(Run("FnFetchFrmDB", "N", "FAM_tRenewal/NewAcctId=")(1), "FAM_tRenewal/NewAcctId"))
        Run("FnSetToDB", "NC", "FAM_tRenewal/TransferAmt=9000")
        Run("FnSetToDB", "A", "evUsrId=CHECKER")
        ' The new account takes quantity 10 at 1000 each, but its total is the transfer amount
        ' 9000, not 10 x 1000 = 10000, and it records account 100 as its origin.
        Assert.Equal("10|1000|9000|100", Query("SELECT Qty || '|' || PriceForQty || '|' || TotalPrice || '|' || RenewedFrom FROM INT_tAcctMst WHERE PrdID = 'TD1' AND AcctID = '1'"))
        Dim arrRes() As String = Run("FnFetchFrmDB", "N", "FAM_tRenewal/AccountID=1", "FAM_tRenewal/NewAcctId=", "FAM_tRenewal/TotalPrice=")
        ' Renewing account 1 itself proposes the next number, 2, and carries its total 9000.
        Assert.Equal("2", Field(arrRes(1), "FAM_tRenewal/NewAcctId"))
        Assert.Equal("9000", Field(arrRes(1), "FAM_tRenewal/TotalPrice"))
        Run("FnSetToDB", "NC", "FAM_tRenewal/AccountID=1", "FAM_tRenewal/NewAcctId=2")
        Run("FnSetToDB", "A", "FAM_tRenewal/AccountID=1", "FAM_tRenewal/NewAcctId=2", "evUsrId=CHECKER")
        ' Approving that renewal marks account 1 as renewed to 2.
        Assert.Equal("2", Query("SELECT RenewedTo FROM INT_tAcctMst WHERE AcctID = '1'"))
    End Sub

    <Fact>
    Public Sub WaitingAndApprovedRenewalsAreGuarded()
        Run("FnSetToDB", "NC")
        ' While the renewal waits, a V fetch answers P020.
        Assert.Equal("P020", MessageIDs(Run("FnFetchFrmDB", "V")(1)))
        Assert.Equal("P004", MessageIDs(Run("FnSetToDB", "R", "evUsrId=CHECKER")(1)))
        ' After the reject nothing waits, so a second reject and a delete both answer E001, and
        ' the table is empty.
        Dim arrRes() As String = Run("FnSetToDB", "R", "evUsrId=CHECKER")
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM FAM_tRenewal"))
        arrRes = Run("FnDeleteFrmDB", "D")
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Run("FnSetToDB", "NC")
        Run("FnSetToDB", "A", "evUsrId=CHECKER")
        ' A change of the approved renewal is refused; the amount stays 10000 and nothing is
        ' queued.
        arrRes = Run("FnSetToDB", "MC", "FAM_tRenewal/TransferAmt=1")
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("10000|0", Query("SELECT RenevalAmt || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM FAM_tRenewal"))
        ' Refusal answers the status and message text; an M fetch with NewAcctId blanked gets a
        ' different refusal.
        Assert.Equal("0|Approved records Cannot Be Modified", Refusal(Scr, "renewal_new.xml", "evOprtnTag=M"))
        Assert.Equal("0|Select NewAccount ID", Refusal(Scr, "renewal_new.xml", "evOprtnTag=M", "FAM_tRenewal/NewAcctId="))

        ' Deleting the approved renewal is refused with a "Cannot Be Deleted" message.
        Assert.Contains("Cannot Be Deleted", Run("FnDeleteFrmDB", "D")(1))
        ' A view of account 5, which has no renewal, answers P019.
        Assert.Equal("P019", MessageIDs(Run("FnFetchFrmDB", "V", "FAM_tRenewal/AccountID=5")(1)))
    End Sub
End Class
