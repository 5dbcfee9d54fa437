Imports Xunit

''' <summary>
''' The mandate screen with whole start and end dates, OM_15GH_mst_Add, through the start.
''' </summary>
Public Class Mandate15GHTests
    Private Const Scr As String = "OM_15GH_mst_Add"

    Public Sub New()
        FreshDB()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("15gh_new.xml", arrSet), "false")
    End Function

    ''' <summary>
    ''' This table keeps its approval state in Status: N after the maker's save, Y after the
    ''' checker's. The M fetch gives Startdate as the whole date 2027-01-05 and a grid with ITEMDET
    ''' rows.
    ''' </summary>
    <Fact>
    Public Sub NewMandateSavedApprovedAndFetched()
        Assert.Equal("P006", MessageIDs(Save("Lon_tNachmandate/Cusinfo=EMI < 5000")(1)))
        Assert.Equal("N|EMI < 5000", Query("SELECT Status || '|' || Cusinfo FROM Lon_tNachmandate WHERE Acctid = '54321'"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("15gh_new.xml", "evOprtnTag=M", "Lon_tNachmandate/Startdate=", "Lon_tNachmandate/Status="))
        Assert.Equal("2027-01-05", Field(arrRes(1), "Lon_tNachmandate/Startdate"))
        Assert.Equal("Y", Field(arrRes(1), "Lon_tNachmandate/Status"))
        Assert.Contains("ITEMDET", Field(arrRes(1), "Lon_tNachmandate/DSADet_GrdXml"))
    End Sub

    ''' <summary>
    ''' Branch 99 answers 0 with V012. A second mandate for the same account is refused with
    ''' "Account is not valid", leaving one row.
    ''' </summary>
    <Fact>
    Public Sub SaveRefusedForUnknownBranchAndSecondMandate()
        Dim arrRes() As String = Save("Lon_tNachmandate/BrID=99")
        Assert.Equal("0|V012", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Save()
        Assert.Contains("Account is not valid", Save("evDateTime=20261215100000")(1))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM Lon_tNachmandate"))
    End Sub

    ''' <summary>
    ''' The stored Debitamt stays 1800 while the change waits. The last round approves without
    ''' repeating the amount and still stores 2600, so the value comes from the waiting change.
    ''' </summary>
    <Fact>
    Public Sub ChangeIsStoredOnlyOnApproval()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Dim arrRes() As String = Save("evOprtnTag=MC", "Lon_tNachmandate/Debitamt=2200")
        Assert.Equal("-1|P001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("1800", Query("SELECT Debitamt FROM Lon_tNachmandate"))
        Save("evOprtnTag=A", "evUsrId=CHECKER", "Lon_tNachmandate/Debitamt=2200")
        Assert.Equal("2200|Y", Query("SELECT Debitamt || '|' || Status FROM Lon_tNachmandate"))
        Save("evOprtnTag=MC", "Lon_tNachmandate/Debitamt=2600")
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("2600", Query("SELECT Debitamt FROM Lon_tNachmandate"))
    End Sub

    ''' <summary>
    ''' A new mandate is waiting when LN02 is freed from approval, and a change then answers 0 with
    ''' E001.
    ''' </summary>
    <Fact>
    Public Sub ChangeOnAMenuWithoutApprovalIsRefusedWithTheScreen()
        Save()
        Query("INSERT INTO TT_tMenuApprv VALUES ('LN02', 'N')")
        Dim arrRes() As String = Save("evOprtnTag=MC", "Lon_tNachmandate/Debitamt=2200")
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
    End Sub

    ''' <summary>
    ''' The branch 02 reply carries that save's Debitamt of 999 and no branch 01 grid row.
    ''' </summary>
    <Fact>
    Public Sub MandateIsOpenedInTheBranchOfTheRequest()
        Dim strReply As String = OpenedInBranch02(Scr, "15gh_new.xml", "Lon_tNachmandate", "Lon_tNachmandate/Debitamt=999")
        Assert.Equal("999", Field(strReply, "Lon_tNachmandate/Debitamt"))
        Assert.DoesNotContain("BrID=""01""", Field(strReply, "Lon_tNachmandate/DSADet_GrdXml"))
    End Sub
End Class
