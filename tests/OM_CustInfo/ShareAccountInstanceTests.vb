Imports Xunit

''' <summary>
''' The share account screen, OM_ShareAccountInstance, through the start; customers C100 and C200
''' of branch 01 are in the customer master (for their names), product SH01 is the shipped A-class
''' share product.
''' </summary>
Public Class ShareAccountInstanceTests
    ''' <summary>
    ''' Every request this class sends is for this screen; the customer names it reports come from
    ''' the customer master rows that the constructor inserts.
    ''' </summary>
    Private Const Scr As String = "OM_ShareAccountInstance"

    Public Sub New()
        FreshDB()
        Query("INSERT INTO CUS_tCusMst (BrID, CusID, MemLName, Approve) VALUES ('01', 'C100', 'Asha Rao', 'Y'), ('01', 'C200', 'Ravi Das', 'Y')")
    End Sub

    ''' <summary>
    ''' Saves go through Job, which passes AllowOverride "false". Every other method gets the same
    ''' example request with "true" as its extra argument, so a test names only the method, the
    ''' operation tag and its changes.
    ''' </summary>
    Private Function Run(ByVal strMethod As String, ByVal strTag As String, ParamArray arrSet() As String) As String()
        If strMethod = "FnSetToDB" Then Return Job(Scr, "shareaccount_new.xml", strMethod, strTag, arrSet)
        Return [Call](Scr, strMethod, Request("shareaccount_new.xml", {"evOprtnTag=" & strTag}.Concat(arrSet).ToArray()), "true")
    End Function

    ''' <summary>
    ''' The maker's save waits unapproved (N). An approval by the same user is refused with P008,
    ''' and the CHECKER's approval sets Approve to Y. The view request blanks PrdID so that the
    ''' reply fills it in. DCusId comes back as the name the constructor inserted into the customer
    ''' master.
    ''' </summary>
    <Fact>
    Public Sub AccountOpenedApprovedAndViewed()
        Assert.Equal("P006", MessageIDs(Run("FnSetToDB", "NC")(1)))
        Assert.Equal("N", Query("SELECT Approve FROM CUS_tShrAcctMst WHERE CusID = 'C100'"))
        Assert.Equal("P008", MessageIDs(Run("FnSetToDB", "A")(1)))
        Assert.Equal("P003", MessageIDs(Run("FnSetToDB", "A", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y", Query("SELECT Approve FROM CUS_tShrAcctMst WHERE CusID = 'C100'"))
        Dim arrRes() As String = Run("FnFetchFrmDB", "V", "CUS_tShrAcctMst/PrdID=")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("SH01", Field(arrRes(1), "CUS_tShrAcctMst/PrdID"))
        Assert.Equal("Asha Rao", Field(arrRes(1), "CUS_tShrAcctMst/DCusId"))
    End Sub

    ''' <summary>
    ''' The UI event fills the blank AcctID with 1. A save that asks for 5 is renumbered (P010
    ''' before P006) and stored as 1, so the number comes from the sequence and not from the
    ''' request. C200 then gets 2, which leaves CurVal of the branch 01 ASHR row at 2.
    ''' </summary>
    <Fact>
    Public Sub AccountsAreNumberedFromTheBranchsShareSequence()
        Assert.Equal("1", Field(Run("FnCallFrmUIEvent", "NC", "CUS_tShrAcctMst/AcctID=")(1), "CUS_tShrAcctMst/AcctID"))
        Assert.Equal("P010 P006", MessageIDs(Run("FnSetToDB", "NC", "CUS_tShrAcctMst/AcctID=5")(1)))
        Assert.Equal("1", Query("SELECT AcctID FROM CUS_tShrAcctMst WHERE CusID = 'C100'"))
        Run("FnSetToDB", "NC", "CUS_tShrAcctMst/CusID=C200", "CUS_tShrAcctMst/AcctID=2")
        Assert.Equal("2", Query("SELECT AcctID FROM CUS_tShrAcctMst WHERE CusID = 'C200'"))
        Assert.Equal("2", Query("SELECT CurVal FROM TT_tSequence WHERE Purpose = 'ASHR' AND BrID = '01'"))
    End Sub

    ''' <summary>
    ''' A change to an approved account keeps the stored No and only flags the row with SendToEdit
    ''' Y, while the M fetch already shows the waiting Yes. Approval writes Yes and clears the flag.
    ''' The history fetch, keyed by the HistID of the _H row, still shows the replaced No.
    ''' </summary>
    <Fact>
    Public Sub ChangeWaitsAndTheReplacedVersionIsKept()
        Run("FnSetToDB", "NC")
        Run("FnSetToDB", "A", "evUsrId=CHECKER")
        Assert.Equal("P001", MessageIDs(Run("FnSetToDB", "MC", "CUS_tShrAcctMst/WhetherRepatriate=Yes")(1)))
        Assert.Equal("No|Y", Query("SELECT WhetherRepatriate || '|' || SendToEdit FROM CUS_tShrAcctMst"))
        Assert.Equal("Yes", Field(Run("FnFetchFrmDB", "M")(1), "CUS_tShrAcctMst/WhetherRepatriate"))
        Run("FnSetToDB", "A", "evUsrId=CHECKER")
        Assert.Equal("Yes|N", Query("SELECT WhetherRepatriate || '|' || SendToEdit FROM CUS_tShrAcctMst"))
        Assert.Equal("No", Field(Run("FnFetchFrmDB", "H", "TBLCONTROLDEF/HDU_PK_ID=" & Query("SELECT HistID FROM CUS_tShrAcctMst_H"))(1), "CUS_tShrAcctMst/WhetherRepatriate"))
    End Sub

    ''' <summary>
    ''' The unknown product SH09 is refused on the save and on the UI event alike. While one account
    ''' waits, a second new save at a later time answers 0. The waiting account cannot be opened for
    ''' change (P009), and deleting it (P002) empties both the table and the queue.
    ''' </summary>
    <Fact>
    Public Sub UnknownProductAndWaitingAccountsAreRefused()
        Assert.Equal("V002", MessageIDs(Run("FnSetToDB", "NC", "CUS_tShrAcctMst/PrdID=SH09")(1)))
        Assert.Equal("V002", MessageIDs(Run("FnCallFrmUIEvent", "NC", "CUS_tShrAcctMst/PrdID=SH09")(1)))
        Run("FnSetToDB", "NC")
        Assert.Equal("0", Run("FnSetToDB", "NC", "evDateTime=20261215140100")(0))
        Assert.Equal("P009", MessageIDs(Run("FnFetchFrmDB", "M")(1)))
        Assert.Equal("P002", MessageIDs(Run("FnDeleteFrmDB", "D")(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM CUS_tShrAcctMst"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    ''' <summary>
    ''' Two customer master saves, each approved, come before the share screen is asked for a
    ''' number. The screen then offers 3 for C300 and stores 3, which shows that both screens count
    ''' from the same numbering.
    ''' </summary>
    <Fact>
    Public Sub CustomerMastersShareAccountsTakeTheirNumbers()
        Dim objCus As New Customers("OM_CustomerMaster", "customermaster_new.xml")
        objCus.Save("false")
        objCus.Approve("1")
        objCus.Save("false", "evDateTime=20261215100000", "CUS_tCusMst/MemLName=Ravi Iyer")
        objCus.Approve("2")
        Assert.Equal("3", Field(Run("FnCallFrmUIEvent", "NC", "CUS_tShrAcctMst/CusID=C300", "CUS_tShrAcctMst/AcctID=")(1), "CUS_tShrAcctMst/AcctID"))
        Assert.Equal("P006", MessageIDs(Run("FnSetToDB", "NC", "CUS_tShrAcctMst/CusID=C300", "CUS_tShrAcctMst/AcctID=3")(1)))
        Assert.Equal("3", Query("SELECT AcctID FROM CUS_tShrAcctMst WHERE CusID = 'C300'"))
    End Sub

    ''' <summary>
    ''' Deleting account 2 answers 0 and removes nothing. Both accounts and both queue entries
    ''' remain, as the single concatenated row "C100 1|C200 2|2" shows.
    ''' </summary>
    <Fact>
    Public Sub DeleteLeavesAnotherCustomersAccount()
        Run("FnSetToDB", "NC")
        Run("FnSetToDB", "NC", "CUS_tShrAcctMst/CusID=C200", "CUS_tShrAcctMst/AcctID=2")
        Assert.Equal("0", Run("FnDeleteFrmDB", "D", "CUS_tShrAcctMst/AcctID=2")(0))
        Assert.Equal("C100 1|C200 2|2", Query("SELECT group_concat(CusID || ' ' || AcctID, '|') || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM CUS_tShrAcctMst"))
    End Sub

    ''' <summary>
    ''' A TT_tMenuApprv row with ApprvReq N for SHR01 makes the first save store the account
    ''' approved at once, answering P020 and no other message.
    ''' </summary>
    <Fact>
    Public Sub MenuWithoutApprovalStoresTheAccountApprovedWithOneP020()
        Query("INSERT INTO TT_tMenuApprv (MnuID, ApprvReq) VALUES ('SHR01', 'N')")
        Assert.Equal("P020", MessageIDs(Run("FnSetToDB", "NC")(1)))
        Assert.Equal("Y", Query("SELECT Approve FROM CUS_tShrAcctMst WHERE CusID = 'C100'"))
    End Sub

    ''' <summary>
    ''' A view for customer C100 before any save answers status 0 with V017.
    ''' </summary>
    <Fact>
    Public Sub ViewOfACustomerWithNoAccountAnswersV017()
        Dim arrRes() As String = Run("FnFetchFrmDB", "V")
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V017", MessageIDs(arrRes(1)))
    End Sub
End Class
