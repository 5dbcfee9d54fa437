Imports Xunit

''' <summary>
''' The main job of each customer grid screen through the start: the example's two grid rows saved,
''' approved and fetched back.
''' </summary>
Public Class CusGridTests
    ''' <summary>
    ''' Customer 01/1, plus approved investments FD and RD for the preferred-investment rows to
    ''' name.
    ''' </summary>
    Public Sub New()
        FreshDB()
        AddCustomer()
        Query("INSERT INTO CUS_tPrefInvestments (InvShrtDescr, InvDescr, Approve) VALUES ('FD', 'Fixed deposit', 'Y'), ('RD', 'Recurring deposit', 'Y')")
    End Sub

    ''' <summary>
    ''' Each row gives a screen, its example, the grid field, the table, and two attribute fragments
    ''' that the fetched grid must hold. OM_OthBnkAcct's grid sits under SAM_tAddDetl.
    ''' </summary>
    <Theory>
    <InlineData("OM_SrcofIncome", "srcofincome_new.xml", "TBLCONTROL/Address_GrdXml", "CUS_tSrcofIncome", "IncSource=""Salary""", "IncSource=""Rent""")>
    <InlineData("OM_SrcofExpenses", "srcofexpenses_new.xml", "TBLCONTROL/Address_GrdXml", "CUS_tExpenses", "ExpType=""Rent""", "ExpType=""School fees""")>
    <InlineData("OM_AssetsLiab", "assetsliab_new.xml", "TBLCONTROL/AsstLiab_GrdXml", "CUS_tAssetLiableDetl", "Descr=""House""", "Descr=""Housing loan""")>
    <InlineData("OM_PrefInv", "custprefinv_new.xml", "TBLCONTROL/Address_GrdXml", "CUS_tMemPrefInvestments", "InvShrtDescr=""FD""", "InvShrtDescr=""RD""")>
    <InlineData("OM_OthBnkAcct", "othbnkacct_new.xml", "SAM_tAddDetl/Address_GrdXml", "CUS_tOthBnkAcct", "AcctNo=""30012345678""", "AcctNo=""0045002211""")>
    Public Sub GridIsStoredOnApprovalAndFetched(ByVal strScreen As String, ByVal strFile As String, ByVal strGrid As String, ByVal strTable As String, ByVal strRow1 As String, ByVal strRow2 As String)
        ' SaveApproveFetch itself asserts P006, P003 and -1 before returning the grid.
        Dim strFetched As String = SaveApproveFetch(strScreen, strFile, strGrid)
        ' Contains checks the raw XML text, so the fragment's quoting must match exactly.
        Assert.Contains(strRow1, strFetched)
        Assert.Contains(strRow2, strFetched)
        ' The stored row belongs to branch 01, customer 1, is approved, and the queue is empty.
        Assert.Equal("01|1|Y|0", Query("SELECT BrID || '|' || CusID || '|' || Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM " & strTable))
    End Sub

    <Theory>
    <InlineData("OM_SrcofIncome", "srcofincome_new.xml", "CUS_tSrcofIncome")>
    <InlineData("OM_SrcofExpenses", "srcofexpenses_new.xml", "CUS_tExpenses")>
    <InlineData("OM_AssetsLiab", "assetsliab_new.xml", "CUS_tAssetLiableDetl")>
    <InlineData("OM_PrefInv", "custprefinv_new.xml", "CUS_tMemPrefInvestments")>
    <InlineData("OM_OthBnkAcct", "othbnkacct_new.xml", "CUS_tOthBnkAcct")>
    Public Sub MissingDraftIsRefusedAndASentDraftWaits(ByVal strScreen As String, ByVal strFile As String, ByVal strTable As String)
        ' A G fetch of draft key 9 when no draft exists fails with V017.
        Dim arrRes() As String = [Call](strScreen, "FnFetchFrmDB", Request(strFile, "evOprtnTag=G", "TBLCONTROLDEF/HDU_PK_ID=9"))
        Assert.Equal("0|V017", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        [Call](strScreen, "FnSetToDB", Request(strFile, "evOprtnTag=NF"), "false")
        ' After an NF save makes draft 1, GC sends that draft on. It waits like a normal save
        ' (P006): Approve N and one queue row.
        arrRes = [Call](strScreen, "FnSetToDB", Request(strFile, "evOprtnTag=GC", "TBLCONTROLDEF/HDU_PK_ID=1"), "false")
        Assert.Equal("-1|P006", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("N|1", Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM " & strTable))
    End Sub
End Class
