Imports Xunit

''' <summary>
''' The customer director screen, clsOM_CusDirDet, through the start.
''' </summary>
Public Class CusDirectorTests
    Private Const Scr As String = "clsOM_CusDirDet"

    Public Sub New()
        FreshDB()
    End Sub

    ''' <summary>
    ''' Saves the director screen from cusdirdet_new.xml, whose grid holds director D1 at 12 Hill
    ''' Road.
    ''' </summary>
    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("cusdirdet_new.xml", arrSet), "false")
    End Function

    ''' <summary>
    ''' The director grid of the screen: one ITEMDET row per director, with its address XML in HdnAddr.
    ''' </summary>
    Private Function Grid(ParamArray arrDir() As String) As String
        ' Builds the director grid XML. Grid("D2") gives one ITEMDET with DirectorID D2, DirLName
        ' "D2 Name", Exist N and GrdRecStatus I, plus an address of type R at "D2 Street", Pune.
        Dim strRows As String = ""
        For Each strDir As String In arrDir
            Dim strAddr As String = "<NewDataSet><ITEMDET ADDTYPE=""R"" ADD1=""" & strDir & " Street"" CITY=""Pune"" STATUS=""I"" /></NewDataSet>"
            ' The address XML sits inside an attribute of the grid XML, so it is escaped with
            ' SecurityElement.Escape; unescaped quotes and angle brackets would break the outer
            ' element.
            strRows &= "<ITEMDET DirectorID=""" & strDir & """ DirCustID="""" DirLName=""" & strDir & " Name"" Exist=""N"" GrdRecStatus=""I"" HdnAddr=""" & Security.SecurityElement.Escape(strAddr) & """ />"
        Next
        Return "<NewDataSet>" & strRows & "</NewDataSet>"
    End Function

    ''' <summary>
    ''' Stores the template record and has CHECKER approve it, which is the starting point for the
    ''' tests that need an approved record.
    ''' </summary>
    Private Sub SaveApproved()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
    End Sub

    <Fact>
    Public Sub NewDirectorsAreStoredOnApprovalAndFetched()
        Assert.Equal("-1", Save()(0))
        Assert.Equal("N", Query("SELECT Approve FROM SAM_tCustDirectorAcctLink"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        ' Approval marks both the account link and the director detail Y, and D1's address under
        ' PURPOSE CUS is stamped approved by CHECKER.
        Assert.Equal("D1|Y|Y", Query("SELECT l.DirectorID || '|' || l.Approve || '|' || d.Approve FROM SAM_tCustDirectorAcctLink l JOIN SAM_tDirectorDetl d ON d.DirectorID = l.DirectorID"))
        Assert.Equal("12 Hill Road|Y|CHECKER", Query("SELECT ADD1 || '|' || APPROVE || '|' || LSTAPPRVDBY FROM SAM_tAddDetl WHERE PURPOSE = 'CUS' AND ID = 'D1'"))
        ' The grid field is blanked, so the director and address text asserted next are rebuilt
        ' from the stored rows.
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("cusdirdet_new.xml", "evOprtnTag=M", "TBLCONTROL/GrdDirDetl_GrdXml="))
        Assert.Contains("DirectorID=""D1""", Field(arrRes(1), "TBLCONTROL/GrdDirDetl_GrdXml"))
        Assert.Contains("12 Hill Road", Field(arrRes(1), "TBLCONTROL/GrdDirDetl_GrdXml"))
        Save("evOprtnTag=MC", "TBLCONTROL/GrdDirDetl_GrdXml=" & Grid("D2"))
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("D2 Street|Y", Query("SELECT ADD1 || '|' || APPROVE FROM SAM_tAddDetl WHERE PURPOSE = 'CUS' AND ID = 'D2'"))
    End Sub

    <Fact>
    Public Sub RecordWaitingAsNewCannotBeSavedOrOpened()
        Save()
        ' While the record waits as new, a save with two directors is refused with V017, opening
        ' it gives V017 too, and the link table keeps its single row.
        Dim arrRes() As String = Save("evDateTime=20261215100000", "TBLCONTROL/GrdDirDetl_GrdXml=" & Grid("D1", "D2"))
        Assert.Equal("0", arrRes(0))
        Assert.Equal("V017", MessageIDs(arrRes(1)))
        Assert.Equal("V017", MessageIDs([Call](Scr, "FnFetchFrmDB", Request("cusdirdet_new.xml", "evOprtnTag=M"))(1)))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM SAM_tCustDirectorAcctLink"))
    End Sub

    <Fact>
    Public Sub RejectedChangeBringsBackTheApprovedDirectors()
        SaveApproved()
        ' A change to D2 is stored at once in the link table with Approve M, while D1's approved
        ' version is kept elsewhere until the checker decides.
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "TBLCONTROL/GrdDirDetl_GrdXml=" & Grid("D2"))(1)))
        Assert.Equal("D2|M", Query("SELECT DirectorID || '|' || Approve FROM SAM_tCustDirectorAcctLink"))
        ' The reject sent from branch 02 answers "0" with E001 and leaves D2|M in place; only the
        ' reject from the request's own branch restores D1|Y, removes D2's detail and empties the
        ' queue.
        Dim arrRes() As String = Save("evOprtnTag=R", "evUsrId=CHECKER", "evBrId=02", "TBLCONTROL/GrdDirDetl_GrdXml=" & Grid("D2"))
        Assert.Equal("0 E001 D2|M", arrRes(0) & " " & MessageIDs(arrRes(1)) & " " & Query("SELECT DirectorID || '|' || Approve FROM SAM_tCustDirectorAcctLink"))
        Assert.Equal("P004", MessageIDs(Save("evOprtnTag=R", "evUsrId=CHECKER", "TBLCONTROL/GrdDirDetl_GrdXml=" & Grid("D2"))(1)))
        Assert.Equal("D1|Y", Query("SELECT DirectorID || '|' || Approve FROM SAM_tCustDirectorAcctLink"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM SAM_tDirectorDetl WHERE DirectorID = 'D2'"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    <Fact>
    Public Sub OnlyARecordWaitingForApprovalIsDeleted()
        SaveApproved()
        ' An approved record with nothing waiting cannot be deleted (V099); only a record still
        ' waiting as new, such as C300 here, is deleted.
        Assert.Equal("V099", MessageIDs([Call](Scr, "FnDeleteFrmDB", Request("cusdirdet_new.xml", "evOprtnTag=D"))(1)))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM SAM_tCustDirectorAcctLink"))
        Save("SAM_tCustDirectorAcctLink/CusID=C300", "TBLCONTROL/GrdDirDetl_GrdXml=" & Grid("D3"))
        Assert.Equal("P002", MessageIDs([Call](Scr, "FnDeleteFrmDB", Request("cusdirdet_new.xml", "evOprtnTag=D", "SAM_tCustDirectorAcctLink/CusID=C300"))(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM SAM_tCustDirectorAcctLink WHERE CusID = 'C300'"))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    <Fact>
    Public Sub CustomerIsTakenAsDirectorOnlyOnce()
        ' C500 is only a customer, while C600 is already an approved director.
        Query("INSERT INTO CUS_tCusMst (BrID, CusID, MemLName) VALUES ('01', 'C500', 'Meena Shah'), ('01', 'C600', 'Ravi Iyer')")
        Query("INSERT INTO SAM_tDirectorDetl (DirectorID, DirCustID, DirLName, Approve) VALUES ('C600', 'C600', 'Ravi Iyer', 'Y')")
        ' Entering customer C500 fills DirectorID and DirLName from the customer master; entering
        ' C600 answers status "1" with V023.
        Dim arrRes() As String = [Call](Scr, "FnCallFrmUIEvent", Request("cusdirdet_new.xml", "SAM_tDirectorDetl/DirCustID=C500"), "TXTDirCustID", "TextChanged")
        Assert.Equal("C500|Meena Shah", Field(arrRes(1), "SAM_tDirectorDetl/DirectorID") & "|" & Field(arrRes(1), "SAM_tDirectorDetl/DirLName"))
        arrRes = [Call](Scr, "FnCallFrmUIEvent", Request("cusdirdet_new.xml", "SAM_tDirectorDetl/DirCustID=C600"), "TXTDirCustID", "TextChanged")
        Assert.Equal("1", arrRes(0))
        Assert.Equal("V023", MessageIDs(arrRes(1)))
    End Sub

    <Fact>
    Public Sub ApprovedRecordWithAChangeWaitingIsNotDeleted()
        SaveApproved()
        ' With a change waiting, Delete answers V099 and the asserted counts stay one link row,
        ' one history row and one queue entry.
        Save("evOprtnTag=MC", "TBLCONTROL/GrdDirDetl_GrdXml=" & Grid("D2"))
        Assert.Equal("V099", MessageIDs([Call](Scr, "FnDeleteFrmDB", Request("cusdirdet_new.xml", "evOprtnTag=D"))(1)))
        Assert.Equal("1|1|1", Query("SELECT (SELECT COUNT(*) FROM SAM_tCustDirectorAcctLink) || '|' || (SELECT COUNT(*) FROM SAM_tCustDirectorAcctLink_H) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth)"))
    End Sub

    <Fact>
    Public Sub DraftSentWhileTheRecordWaitsAsNewIsRefusedAndKept()
        Save()
        ' The NF save leaves one row in TT_tDraft; the GC request that names it by HDU_PK_ID=1 is
        ' refused with V017 because the record still waits as new, and the draft is kept.
        Save("evOprtnTag=NF", "evDateTime=20261215094000")
        Dim arrRes() As String = Save("evOprtnTag=GC", "evDateTime=20261215095000", "TBLCONTROLDEF/HDU_PK_ID=1")
        Assert.Equal("0|V017", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM TT_tDraft"))
    End Sub

    <Fact>
    Public Sub ViewOfWhatIsNotThereAnswersZero()
        ' Before anything is stored, view answers "0" with V017 and history id 1 answers "0" with
        ' V002; even after approval, U with id 1 answers "0".
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("cusdirdet_new.xml", "evOprtnTag=V"))
        Assert.Equal("0|V017", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        arrRes = [Call](Scr, "FnFetchFrmDB", Request("cusdirdet_new.xml", "evOprtnTag=H", "TBLCONTROLDEF/HDU_PK_ID=1"))
        Assert.Equal("0|V002", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        SaveApproved()
        arrRes = [Call](Scr, "FnFetchFrmDB", Request("cusdirdet_new.xml", "evOprtnTag=U", "TBLCONTROLDEF/HDU_PK_ID=1"))
        Assert.Equal("0", arrRes(0))
    End Sub

    <Fact>
    Public Sub HistoryShowsTheAddressesOfTheVersionAskedFor()
        SaveApproved()
        Save("evOprtnTag=MC", "TBLCONTROL/GrdDirDetl_GrdXml=" & Grid("D2"))
        Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROL/GrdDirDetl_GrdXml=" & Grid("D2"))
        ' History id 1 is the version before the approved change, so its grid shows D1 and its
        ' address, not D2.
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("cusdirdet_new.xml", "evOprtnTag=H", "TBLCONTROLDEF/HDU_PK_ID=1", "TBLCONTROL/GrdDirDetl_GrdXml="))
        Assert.Contains("DirectorID=""D1""", Field(arrRes(1), "TBLCONTROL/GrdDirDetl_GrdXml"))
        Assert.Contains("12 Hill Road", Field(arrRes(1), "TBLCONTROL/GrdDirDetl_GrdXml"))
    End Sub
End Class
