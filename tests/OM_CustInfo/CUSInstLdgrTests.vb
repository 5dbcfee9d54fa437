Imports Xunit

''' <summary>
''' The share instalment ledger, OM_CUSInstLdgr, through the start, on the approved share account 1
''' (product SH01) of branch 01.
''' </summary>
Public Class CUSInstLdgrTests
    ''' <summary>
    ''' Screen name passed to every [Call] in this class.
    ''' </summary>
    Private Const Scr As String = "OM_CUSInstLdgr"

    Public Sub New()
        FreshDB()
        ' Share account 1 is inserted directly as approved, so the facts need no other screen.
        Query("INSERT INTO CUS_tShrAcctMst (BrID, AcctID, CusID, PrdID, Approve) VALUES ('01', '1', '7', 'SH01', 'Y')")
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("cusinstldgr_new.xml", arrSet), "false")
    End Function

    ''' <summary>
    ''' An attribute of the due type strType in the dues (TBLCONTROL/ActualApp) of a reply.
    ''' </summary>
    Private Shared Function Due(ByVal strReply As String, ByVal strType As String, ByVal strAttr As String) As String
        ' Parses the dues XML and returns the named attribute of the first ApprRec of that type.
        ' If no record matches, SelectSingleNode returns Nothing and reading .Value throws.
        Dim xdApp As New Xml.XmlDocument
        xdApp.LoadXml(Field(strReply, "TBLCONTROL/ActualApp"))
        Return xdApp.SelectSingleNode("//ApprRec[@OptnTypeID='" & strType & "']/@" & strAttr).Value
    End Function

    <Fact>
    Public Sub SharePaymentIsPostedOnApproval()
        Dim arrRes() As String = Save()
        ' A save both waits (P006) and reports P023. It stores header group 1 as N with two ledger
        ' rows, and no journal yet.
        Assert.Equal("-1|P006 P023", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("1|N|2", Query("SELECT h.InsGrpID || '|' || h.Approve || '|' || (SELECT COUNT(*) FROM SAM_tInstLdgr) FROM CUS_tShrInstLdgrHdr h"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM FAS_tJournal"))
        ' The checker's U fetch with queue key 1 shows group 1 as waiting.
        Dim strWaiting As String = [Call](Scr, "FnFetchFrmDB", Request("cusinstldgr_new.xml", "evOprtnTag=U", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=1"))(1)
        Assert.Equal("U|1", Field(strWaiting, "EVRECSTATUS") & "|" & Field(strWaiting, "CUS_tShrInstLdgrHdr/InsGrpID"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER", "CUS_tShrInstLdgrHdr/InsGrpID=1")(1)))
        ' Approval posts the journal: credits of 1000 share capital and 50 charges against a TCSH
        ' debit of 1000 + 50 = 1050. printf('%g') drops the trailing zeros.
        Assert.Equal("C SHARECAPITAL 1000|C CHARGES 50|D TCSH 1050", Query("SELECT group_concat(DrCr || ' ' || Purpose || ' ' || printf('%g', Amount), '|') FROM FAS_tJournal"))
        ' The approved header is kept in the history table, and the queue is empty.
        Assert.Equal("Y|0", Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM CUS_tShrInstLdgrHdr_H"))
    End Sub

    <Fact>
    Public Sub GroupsAreNumberedAndSavesTakeTheCertificateAndDistinctiveNumbers()
        Query("INSERT INTO CUS_tShrAcctMst (BrID, AcctID, CusID, PrdID, Approve) VALUES ('01', '2', '8', 'SH01', 'Y')")
        Save()
        ' A second group, for account 2 with certificate 2 and 500 of share capital.
        Save("CUS_tShrInstLdgrHdr/AcctID=2", "CUS_tShrInstLdgrHdr/CertNo=2", "TBLCONTROL/BOXML=<NewDataSet><ITEMDET BrID=""01"" PrdID=""SH01"" AcctID=""2"" SHARECAPITAL=""500"" /></NewDataSet>")
        ' Groups are numbered 1 and 2 in save order, each with its certificate.
        Assert.Equal("1 1|2 2", Query("SELECT group_concat(InsGrpID || ' ' || CertNo, '|') FROM CUS_tShrInstLdgrHdr"))
        ' After two certificates, the N fetch proposes CertNo 3. The share count's onchange gives
        ' 21 as the next distinctive number.
        Assert.Equal("3|21", Field([Call](Scr, "FnFetchFrmDB", Request("cusinstldgr_new.xml", "evOprtnTag=N"))(1), "CertNo") & "|" &
                     Field([Call](Scr, "FnCallFrmUIEvent", Request("cusinstldgr_new.xml", "evOprtnTag=N"), "TTNNoOfShr", "onchange")(1), "DistFrom"))
    End Sub

    <Fact>
    Public Sub ApprovedPaymentsSettleTheOverdueDuesFirst()
        ' The first due is overdue and the second is current.
        Query("INSERT INTO SAM_tAcctDues VALUES ('01', 'SH01', '1', 'SHR', '2026-11-01', 500), ('01', 'SH01', '1', 'SHR', '2026-12-15', 300)")
        Dim strBefore As String = [Call](Scr, "FnCallFrmUIEvent", Request("cusinstldgr_new.xml", "evOprtnTag=N"), "TXTAcctID", "onchange")(1)
        ' Before payment, the account has 500 overdue, 300 current, and 800 pending in all.
        Assert.Equal("500 300 500 300 800", String.Join(" ", {"OverDueAmt", "CurrDueAmt", "PrevPendingAmt", "CurrPendingAmt", "PendAmt"}.Select(Function(a) Due(strBefore, "SHR", a))))
        ' The account change also fills in the owner, customer 7.
        Assert.Equal("7", Field(strBefore, "TBLCONTROL/CusID"))
        Save("TBLCONTROL/BOXML=<NewDataSet><ITEMDET BrID=""01"" PrdID=""SH01"" AcctID=""1"" SHARECAPITAL=""600"" Option=""TCSH"" /></NewDataSet>")
        Save("evOprtnTag=A", "evUsrId=CHECKER", "CUS_tShrInstLdgrHdr/InsGrpID=1")
        Dim strAfter As String = [Call](Scr, "FnCallFrmUIEvent", Request("cusinstldgr_new.xml", "evOprtnTag=N"), "TXTAcctID", "onchange")(1)
        ' An approved payment of 600 clears the 500 overdue first. The remaining 100 comes off the
        ' 300 current, leaving 0, 200 and 200.
        Assert.Equal("0 200 200", String.Join(" ", {"PrevPendingAmt", "CurrPendingAmt", "PendAmt"}.Select(Function(a) Due(strAfter, "SHR", a))))
    End Sub

    <Fact>
    Public Sub TheAccountsChargeIsAddedToItsDuesWhenTheGroupIsOpened()
        Query("INSERT INTO SAM_tAcctDues VALUES ('01', 'SH01', '1', 'SHR', '2026-11-01', 500)")
        Query("INSERT INTO CUS_tAcctCharges (BrID, AcctID, CusID, ChargeID, Approve) VALUES ('01', '1', '7', 'ADMFEE', 'Y')")
        ' The charge ADMFEE has two rows for product SH01, one for each amount range.
        Query("INSERT INTO SAM_tPrdChrg VALUES ('SH01', 'ADMFEE', '101', 'CHG', 0, 1000, 25, 1), ('SH01', 'ADMFEE', '101', 'CHG', 1000.01, 100000, 40, 1)")
        Save("TBLCONTROL/BOXML=<NewDataSet><ITEMDET BrID=""01"" PrdID=""SH01"" AcctID=""1"" SHARECAPITAL=""400"" CHARGES=""10"" Option=""TCSH"" /></NewDataSet>")
        Dim strEdit As String = [Call](Scr, "FnFetchFrmDB", Request("cusinstldgr_new.xml", "evOprtnTag=M", "CUS_tShrInstLdgrHdr/InsGrpID=1"))(1)
        ' Opening group 1 in M adds the account's charge dues. The group's own CHARGES of 10 shows
        ' as OptnAmt.
        Assert.Equal("30 30 10", Due(strEdit, "CHG", "OverDueAmt") & " " & Due(strEdit, "CHG", "CurrDueAmt") & " " & Due(strEdit, "CHG", "OptnAmt"))
        ' The 400 payment leaves 500 - 400 = 100 overdue, nothing is taken off current dues, and
        ' 100 is pending.
        Assert.Equal("100 0 100", Due(strEdit, "SHR", "PrevPendingAmt") & " " & Due(strEdit, "SHR", "CurrPendingAmt") & " " & Due(strEdit, "SHR", "PendAmt"))
    End Sub

    <Fact>
    Public Sub OpenedGroupTakesWhatExceedsTheOverdueOffTheCurrentDues()
        Query("INSERT INTO SAM_tAcctDues VALUES ('01', 'SH01', '1', 'SHR', '2026-11-01', 500), ('01', 'SH01', '1', 'SHR', '2026-12-15', 300)")
        Save("TBLCONTROL/BOXML=<NewDataSet><ITEMDET BrID=""01"" PrdID=""SH01"" AcctID=""1"" SHARECAPITAL=""600"" Option=""TCSH"" /></NewDataSet>")
        Dim strEdit As String = [Call](Scr, "FnFetchFrmDB", Request("cusinstldgr_new.xml", "evOprtnTag=M", "CUS_tShrInstLdgrHdr/InsGrpID=1"))(1)
        ' Even unapproved, opening the group counts its 600: 500 clears the overdue and 100 comes
        ' off the 300 current, leaving 200.
        Assert.Equal("0 200 200", String.Join(" ", {"PrevPendingAmt", "CurrPendingAmt", "PendAmt"}.Select(Function(a) Due(strEdit, "SHR", a))))
    End Sub

    <Fact>
    Public Sub WrongRequestsAreRefused()
        ' An N fetch with OprID 61 is refused with V031.
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("cusinstldgr_new.xml", "evOprtnTag=N", "CUS_tShrInstLdgrHdr/OprID=61"))
        Assert.Equal("0|V031", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Save()
        ' The same example saved again while its group waits is refused with V017.
        arrRes = Save()
        Assert.Equal("0|V017", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        ' An account that has no record, 9, is refused with V025.
        Assert.Equal("V025", MessageIDs(Save("TBLCONTROL/BOXML=<NewDataSet><ITEMDET BrID=""01"" PrdID=""SH01"" AcctID=""9"" SHARECAPITAL=""5"" /></NewDataSet>")(1)))
        ' The maker cannot approve their own group (P008). The checker's reject (P004) leaves
        ' Approve N and sets Reject Y.
        Assert.Equal("P008", MessageIDs(Save("evOprtnTag=A", "CUS_tShrInstLdgrHdr/InsGrpID=1")(1)))
        Assert.Equal("P004", MessageIDs(Save("evOprtnTag=R", "evUsrId=CHECKER", "CUS_tShrInstLdgrHdr/InsGrpID=1")(1)))
        Assert.Equal("N|Y", Query("SELECT Approve || '|' || Reject FROM CUS_tShrInstLdgrHdr"))
    End Sub

    <Fact>
    Public Sub OnlyAWaitingGroupIsDeleted()
        Save()
        ' Deleting a waiting group removes its ledger rows and its queue entry.
        Assert.Equal("P002", MessageIDs([Call](Scr, "FnDeleteFrmDB", Request("cusinstldgr_new.xml", "evOprtnTag=D", "CUS_tShrInstLdgrHdr/InsGrpID=1"))(1)))
        Assert.Equal("0 0", Query("SELECT (SELECT COUNT(*) FROM SAM_tInstLdgr) || ' ' || (SELECT COUNT(*) FROM TT_tUnAuth)"))
        Save()
        ' The next group gets number 2, so number 1 is not reused after the delete.
        Save("evOprtnTag=A", "evUsrId=CHECKER", "CUS_tShrInstLdgrHdr/InsGrpID=2")
        ' An approved group cannot be deleted (V027).
        Assert.Equal("V027", MessageIDs([Call](Scr, "FnDeleteFrmDB", Request("cusinstldgr_new.xml", "evOprtnTag=D", "CUS_tShrInstLdgrHdr/InsGrpID=2"))(1)))
    End Sub
End Class
