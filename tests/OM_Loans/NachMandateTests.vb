Imports Xunit

''' <summary>
''' The NACH mandate screen, OM_Nach_mst_Add, through the start.
''' </summary>
Public Class NachMandateTests
    Private Const Scr As String = "OM_Nach_mst_Add"

    Public Sub New()
        FreshDB()
    End Sub

    ''' <summary>
    ''' Every save passes AllowOverride "false".
    ''' </summary>
    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("nach_new.xml", arrSet), "false")
    End Function

    ''' <summary>
    ''' A new mandate saved by the maker and approved by the checker.
    ''' </summary>
    Private Sub SaveApproved()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
    End Sub

    ''' <summary>
    ''' FnInitPage fills the blank BrID with 01 and takes Mandatedate from evBusnsDt.
    ''' </summary>
    <Fact>
    Public Sub InitPageDefaultsBranchAndDate()
        Dim arrRes() As String = [Call](Scr, "FnInitPage", Request("nach_new.xml", "Lon_tNachmandate/BrID=", "evBusnsDt=2027-01-02"))
        Assert.Equal("01", Field(arrRes(1), "Lon_tNachmandate/BrID"))
        Assert.Equal("2027-01-02", Field(arrRes(1), "Lon_tNachmandate/Mandatedate"))
    End Sub

    ''' <summary>
    ''' The queue key is the branch and the account joined by "|", 01|12345. Cusinfo with "&lt;" is
    ''' stored as sent.
    ''' </summary>
    <Fact>
    Public Sub NewMandateWaitsForApproval()
        Dim arrRes() As String = Save("Lon_tNachmandate/Cusinfo=EMI < 5000")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P006", MessageIDs(arrRes(1)))
        Assert.Equal("01|12345", Query("SELECT KeyVal FROM TT_tUnAuth WHERE MnuID = 'LN01'"))
        Assert.Equal("N|EMI < 5000", Query("SELECT Approve || '|' || Cusinfo FROM Lon_tNachmandate"))
    End Sub

    ''' <summary>
    ''' A cycle of 7, a blank amount and a non-numeric start day give three V002 messages in one
    ''' reply with status -2. Nothing reaches the table or the queue.
    ''' </summary>
    <Fact>
    Public Sub SaveRefusedWithEveryMessage()
        Dim arrRes() As String = Save("Lon_tNachmandate/Cycle=7", "Lon_tNachmandate/Debitamt=", "Lon_tNachmandate/Strday=DD")
        Assert.Equal("-2", arrRes(0))
        Assert.Equal("V002 V002 V002", MessageIDs(arrRes(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM Lon_tNachmandate"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    ''' <summary>
    ''' Unknown branch 99 answers 0. A second mandate for account 12345 at another time is refused
    ''' with V002 and "Account is not valid", leaving one row.
    ''' </summary>
    <Fact>
    Public Sub SaveRefusedForUnknownBranchAndSecondMandate()
        Assert.Equal("0", Save("Lon_tNachmandate/BrID=99")(0))
        Save()
        Dim arrRes() As String = Save("evDateTime=20261215100000")
        Assert.Equal("V002", MessageIDs(arrRes(1)))
        Assert.Contains("Account is not valid", arrRes(1))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM Lon_tNachmandate"))
    End Sub

    ''' <summary>
    ''' The checker's approval (-1, P003) sets Approve to Y and empties the queue.
    ''' </summary>
    <Fact>
    Public Sub ApprovalStoresTheMandate()
        Save()
        Dim arrRes() As String = Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P003", MessageIDs(arrRes(1)))
        Assert.Equal("Y", Query("SELECT Approve FROM Lon_tNachmandate WHERE Acctid = '12345'"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    ''' <summary>
    ''' Approval by the maker answers 5 with P008, and the mandate stays N.
    ''' </summary>
    <Fact>
    Public Sub MakerCannotApproveOwnMandate()
        Save()
        Dim arrRes() As String = Save("evOprtnTag=A")
        Assert.Equal("5", arrRes(0))
        Assert.Equal("P008", MessageIDs(arrRes(1)))
        Assert.Equal("N", Query("SELECT Approve FROM Lon_tNachmandate"))
    End Sub

    ''' <summary>
    ''' An approval with nothing waiting still answers -1, with P014, and writes no mandate.
    ''' </summary>
    <Fact>
    Public Sub ApprovalWithNothingWaitingWritesNothing()
        Dim arrRes() As String = Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("P014", MessageIDs(arrRes(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM Lon_tNachmandate"))
    End Sub

    ''' <summary>
    ''' The M fetch for Uniqueid 1 fills the blanked Debitamt and Approve and returns that mandate's
    ''' grid row.
    ''' </summary>
    <Fact>
    Public Sub FetchShowsStoredValuesAndGrid()
        SaveApproved()
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("nach_new.xml", "evOprtnTag=M", "Lon_tNachmandate/Uniqueid=1", "Lon_tNachmandate/Debitamt=", "Lon_tNachmandate/Approve="))
        Assert.Equal("2500", Field(arrRes(1), "Lon_tNachmandate/Debitamt"))
        Assert.Equal("Y", Field(arrRes(1), "Lon_tNachmandate/Approve"))
        Assert.Contains("ITEMDET Uniqueid=""1""", Field(arrRes(1), "Lon_tNachmandate/DSADet_GrdXml"))
    End Sub

    ''' <summary>
    ''' While the change to 3000 waits, the table keeps 2500; approval stores 3000 and keeps Y. The
    ''' second approval carries no amount yet stores 3500, so approval takes the waiting values.
    ''' </summary>
    <Fact>
    Public Sub ChangeIsStoredOnlyOnApproval()
        SaveApproved()
        Assert.Equal("-1", Save("evOprtnTag=MC", "Lon_tNachmandate/Debitamt=3000")(0))
        Assert.Equal("2500", Query("SELECT Debitamt FROM Lon_tNachmandate"))
        Save("evOprtnTag=A", "evUsrId=CHECKER", "Lon_tNachmandate/Debitamt=3000")
        Assert.Equal("3000", Query("SELECT Debitamt FROM Lon_tNachmandate"))
        Assert.Equal("Y", Query("SELECT Approve FROM Lon_tNachmandate"))
        Save("evOprtnTag=MC", "Lon_tNachmandate/Debitamt=3500")
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("3500", Query("SELECT Debitamt FROM Lon_tNachmandate"))
    End Sub

    ''' <summary>
    ''' excycleid 7 on a change answers -2 and queues nothing.
    ''' </summary>
    <Fact>
    Public Sub ChangeWithCycleOutsideBothGroupsIsRefused()
        SaveApproved()
        Dim arrRes() As String = Save("evOprtnTag=MC", "Lon_tNachmandate/excycleid=7")
        Assert.Equal("-2", arrRes(0))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    ''' <summary>
    ''' Rejecting the change, even with its amount in the request, leaves 2500 and Y and empties the
    ''' queue.
    ''' </summary>
    <Fact>
    Public Sub RejectedChangeLeavesTheMandate()
        SaveApproved()
        Save("evOprtnTag=MC", "Lon_tNachmandate/Debitamt=4000")
        Dim arrRes() As String = Save("evOprtnTag=R", "evUsrId=CHECKER", "Lon_tNachmandate/Debitamt=4000")
        Assert.Equal("P004", MessageIDs(arrRes(1)))
        Assert.Equal("2500|Y", Query("SELECT Debitamt || '|' || Approve FROM Lon_tNachmandate"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    ''' <summary>
    ''' Fetch tag U with queue entry 1 shows the waiting 2750 before any approval, and
    ''' ENTITY/EVRECSTATUS reads U.
    ''' </summary>
    <Fact>
    Public Sub PendingRecordIsShownFromTheQueue()
        Save("Lon_tNachmandate/Debitamt=2750")
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("nach_new.xml", "evOprtnTag=U", "TBLCONTROLDEF/HDU_PK_ID=1", "Lon_tNachmandate/Debitamt="))
        Assert.Equal("2750", Field(arrRes(1), "Lon_tNachmandate/Debitamt"))
        Assert.Equal("U", Field(arrRes(1), "ENTITY/EVRECSTATUS"))
    End Sub

    ''' <summary>
    ''' FnRtnListItem answers XML whose ItemValue elements for CYCLE are 5, 10 and 15, in that
    ''' order.
    ''' </summary>
    <Fact>
    Public Sub ListItemsByPurpose()
        Dim strList As String = [Call](Scr, "FnRtnListItem", Request("nach_new.xml"), "CYCLE")
        Assert.Equal("5 10 15", String.Join(" ", Xml.Linq.XDocument.Parse(strList).Descendants("ItemValue").Select(Function(x) x.Value)))
    End Sub

    ''' <summary>
    ''' The Cycle onchange event answers -1 and returns the screen with its Acctid 12345.
    ''' </summary>
    <Fact>
    Public Sub UIEventEchoesTheScreen()
        Dim arrRes() As String = [Call](Scr, "FnCallFrmUIEvent", Request("nach_new.xml"), "Cycle", "onchange")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("12345", Field(arrRes(1), "Lon_tNachmandate/Acctid"))
    End Sub
End Class
