Imports Xunit

''' <summary>
''' The customer master screen, OM_CustomerMaster, through the start.
''' </summary>
Public Class CustomerMasterTests
    ''' <summary>
    ''' The helper is bound to this screen and its example, and the shared facts run through it.
    ''' </summary>
    Private ReadOnly Cus As New Customers("OM_CustomerMaster", "customermaster_new.xml")

    <Fact>
    Public Sub NewCustomerIsSavedApprovedAndFetched()
        Cus.NewCustomerIsSavedApprovedAndFetched()
    End Sub

    <Fact>
    Public Sub SameNameBirthDateAndGenderIsRefusedUnlessOverridden()
        Cus.Save("false")
        ' The same customer saved again at a later time fails (0). The reply names the existing
        ' CusID 1, and no second row is stored.
        Dim arrRes() As String = Cus.Save("false", "evDateTime=20261215100000")
        Assert.Equal("0", arrRes(0))
        Assert.Contains("<CusID>1</CusID>", arrRes(1))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM CUS_tCusMst"))
        ' With "true" as the first argument the duplicate is stored anyway, as CusID 2 with SNo 2
        ' and the same checksum as customer 1.
        Assert.Equal("-1", Cus.Save("true", "evDateTime=20261215100000")(0))
        Assert.Equal("2|2|Asao12051980F", Query("SELECT CusID || '|' || SNo || '|' || CheckSum FROM CUS_tCusMst WHERE CusID = '2'"))
        ' With a different gender and "false", the save succeeds without the override.
        Assert.Equal("-1", Cus.Save("false", "evDateTime=20261215110000", "CUS_tCusMst/Gender=Male")(0))
    End Sub

    <Fact>
    Public Sub CustomerIdIsDrawnOnSaveAndKeptOnApproval()
        ' Each save draws the next CusID and reports it in the Process message: 1, then 2.
        Assert.Equal("CusID 1", Field(Cus.Save("false")(1), "ERRMSG/Process/MSGVALUE"))
        Assert.Equal("CusID 2", Field(Cus.Save("false", "evDateTime=20261215100000", "CUS_tCusMst/MemLName=Ravi Iyer")(1), "ERRMSG/Process/MSGVALUE"))
        ' The maker cannot approve (P008). The checker approves (P003) and customer 1 keeps CusID
        ' 1. A second approval gives P014.
        Assert.Equal("P008", MessageIDs(Cus.Approve("1", "MAKER")(1)))
        Assert.Equal("P003", MessageIDs(Cus.Approve("1")(1)))
        Assert.Equal("1|Y", Query("SELECT CusID || '|' || Approve FROM CUS_tCusMst WHERE MemLName = 'Asha Rao'"))
        Assert.Equal("P014", MessageIDs(Cus.Approve("1")(1)))
        ' Rejecting the waiting customer 2 removes its row and its queue entry.
        Assert.Equal("P004", MessageIDs(Cus.Save("false", "evOprtnTag=R", "evUsrId=CHECKER", "CUS_tCusMst/CusID=2")(1)))
        Assert.Equal("0|0", Query("SELECT (SELECT COUNT(*) FROM CUS_tCusMst WHERE CusID = '2') || '|' || (SELECT COUNT(*) FROM TT_tUnAuth)"))
    End Sub

    <Fact>
    Public Sub LinkedDirectorBlocksTheDelete()
        Cus.Save("false")
        Cus.Approve("1")
        ' A linked director row blocks the delete with V351, and the customer stays.
        Query("INSERT INTO SAM_tCustDirectorAcctLink (BrID, CusID, DirectorID, Approve) VALUES ('01', '1', 'D1', 'Y')")
        Dim strDelete As String = Request("customermaster_new.xml", "evOprtnTag=D", "CUS_tCusMst/CusID=1")
        Dim arrRes() As String = [Call]("OM_CustomerMaster", "FnDeleteFrmDB", strDelete)
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V351", MessageIDs(arrRes(1)))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM CUS_tCusMst"))
        Query("DELETE FROM SAM_tCustDirectorAcctLink")
        ' Once the link is gone the delete succeeds (P002). It clears the customer's rows from the
        ' master, share, dependent and address tables.
        Assert.Equal("P002", MessageIDs([Call]("OM_CustomerMaster", "FnDeleteFrmDB", strDelete)(1)))
        Assert.Equal("0", Query("SELECT (SELECT COUNT(*) FROM CUS_tCusMst) + (SELECT COUNT(*) FROM CUS_tShrAcctMst) + (SELECT COUNT(*) FROM CUS_tDependentDetl) + (SELECT COUNT(*) FROM SAM_tAddDetl)"))
    End Sub

    <Fact>
    Public Sub ChangeToADuplicateIsRefused()
        Cus.ChangeToADuplicateIsRefused()
    End Sub

    <Fact>
    Public Sub CustomerWithoutAddressIsChangedAtOnceOrWaitsForApproval()
        CustomerWithoutAddress(Cus, "CU10")
    End Sub

    ''' <summary>
    ''' A customer saved without an address on menu strMnu: where the menu needs no approval it is
    ''' stored and changed at once; else it waits in the queue and is approved.
    ''' </summary>
    Friend Shared Sub CustomerWithoutAddress(ByVal objCus As Customers, ByVal strMnu As String)
        ' An N row for the menu makes its saves skip approval until the row is deleted.
        Query("INSERT INTO TT_tMenuApprv VALUES ('" & strMnu & "', 'N')")
        objCus.Save("false", "TBLCONTROL/ADDRESS=")
        ' The MC carries customer 1's id, number and checksum with an empty address. The new
        ' father or husband name is stored at once (P001).
        Dim arrRes() As String = objCus.Save("false", "evOprtnTag=MC", "evDateTime=20261215100000", "CUS_tCusMst/CusID=1", "TBLCONTROL/AutoNum=1", "CUS_tCusMst/CheckSum=Asao12051980F", "TBLCONTROL/ADDRESS=", "CUS_tCusMst/MemFatHusLName=Ravi Rao")
        Assert.Equal("-1|P001|Ravi Rao", arrRes(0) & "|" & MessageIDs(arrRes(1)) & "|" & Query("SELECT MemFatHusLName FROM CUS_tCusMst"))
        Query("DELETE FROM TT_tMenuApprv")
        ' With the menu row gone, the next customer, 2, waits, and its approval (P003) sets
        ' Approve Y.
        objCus.Save("false", "evDateTime=20261215110000", "CUS_tCusMst/MemLName=Ravi Iyer", "TBLCONTROL/ADDRESS=")
        Assert.Equal("P003", MessageIDs(objCus.Approve("2")(1)))
        Assert.Equal("Y", Query("SELECT Approve FROM CUS_tCusMst WHERE CusID = '2'"))
    End Sub
End Class
