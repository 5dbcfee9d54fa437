Imports Xunit

''' <summary>
''' The check of OM_PrefInv on the types of its grid, through the start.
''' </summary>
Public Class PrefInvTests
    Private Const Scr As String = "OM_PrefInv"
    Private Const File As String = "custprefinv_new.xml"

    Public Sub New()
        FreshDB()
        AddCustomer()
    End Sub

    ''' <summary>
    ''' Adds a preferred-investment type whose description is the code followed by " deposit";
    ''' strApprove sets its Approve flag.
    ''' </summary>
    Private Sub AddPrefInvestment(ByVal strCode As String, ByVal strApprove As String)
        Query("INSERT INTO CUS_tPrefInvestments (InvShrtDescr, InvDescr, Approve) VALUES ('" & strCode & "', '" & strCode & " deposit', '" & strApprove & "')")
    End Sub

    <Fact>
    Public Sub GridNamesApprovedPreferredInvestmentsOnly()
        AddPrefInvestment("FD", "Y")
        AddPrefInvestment("RD", "N")
        ' Saving the file's own grid is refused with V002, the message naming RD, and neither a
        ' member row nor a queue entry is written.
        Dim arrRes() As String = [Call](Scr, "FnSetToDB", Request(File), "false")
        Assert.Equal("0|V002", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Contains("RD", Field(arrRes(1), "ERRMSG"))
        Assert.Equal("0|0", Query("SELECT (SELECT COUNT(*) FROM CUS_tMemPrefInvestments) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth)"))
        ' Once every type is approved the same grid saves, approves and fetches back.
        Query("UPDATE CUS_tPrefInvestments SET Approve = 'Y'")
        SaveApproveFetch(Scr, File, "TBLCONTROL/Address_GrdXml")
        ' GOLD is in no type row, so the change is refused and the approved member row stays Y
        ' with an empty queue.
        arrRes = [Call](Scr, "FnSetToDB", Request(File, "evOprtnTag=MC", "TBLCONTROL/Address_GrdXml=<NewDataSet><ITEMDET InvShrtDescr=""GOLD"" /></NewDataSet>"), "false")
        Assert.Equal("0|V002", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("Y|0", Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM CUS_tMemPrefInvestments"))
    End Sub

    <Fact>
    Public Sub MissingHistoryAnswers0()
        ' A history fetch for queue entry 1, which holds nothing here, answers 0.
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request(File, "evOprtnTag=H", "TBLCONTROLDEF/HDU_PK_ID=1"))
        Assert.Equal("0", arrRes(0))
    End Sub
End Class
