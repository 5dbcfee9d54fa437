Imports Xunit

''' <summary>
''' The transfer screen, OM_TransferDetl, through the start.
''' </summary>
Public Class TransferDetlTests
    Private Const Scr As String = "OM_TransferDetl"

    Public Sub New()
        FreshDB()
        ' Each test starts from an approved employee in branch 01.
        SaveApprovedEmployee()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("transferdetl_new.xml", arrSet), "false")
    End Function

    Private Function Fetch(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnFetchFrmDB", Request("transferdetl_new.xml", arrSet))
    End Function

    ''' <summary>
    ''' The new screen offers the employee's branch 01 as OldBrID. The save answers -1 with P020,
    ''' yet the transfer stays N and the employee stays in 01. Approval of queue entry 2 (P003 P014)
    ''' sets Y and moves the employee to branch 1. The view names the old branch Head Office and
    ''' lists NewBrID 1 in its grid, and a new request then offers 1.
    ''' </summary>
    <Fact>
    Public Sub ApprovedTransferMovesTheEmployee()
        Assert.Equal("01", Field(Fetch("evOprtnTag=N", "TBLCONTROL/OldBrID=")(1), "TBLCONTROL/OldBrID"))
        Dim arrRes() As String = Save()
        Assert.Equal("-1|P020", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("N|01", Query("SELECT t.Approve || '|' || e.BranchId FROM SAM_tEmpTransfer t JOIN SAM_tEmpMaster e ON e.EmpNo = t.EmpNo"))
        Assert.Equal("P003 P014", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=2")(1)))
        Assert.Equal("Y|1", Query("SELECT t.Approve || '|' || e.BranchId FROM SAM_tEmpTransfer t JOIN SAM_tEmpMaster e ON e.EmpNo = t.EmpNo"))
        Dim strReply As String = Fetch("evOprtnTag=V", "TBLCONTROL/DOldBrID=")(1)
        Assert.Equal("Head Office", Field(strReply, "TBLCONTROL/DOldBrID"))
        Assert.Contains("NewBrID=""1""", Field(strReply, "TBLCONTROL/Grdtransfer_GrdXml"))
        Assert.Equal("1", Field(Fetch("evOprtnTag=N")(1), "TBLCONTROL/OldBrID"))
    End Sub

    ''' <summary>
    ''' While one transfer waits, a second at another time answers 0, and so does a save for the
    ''' unknown employee R9. The change for R9 answers E001 and queues nothing under R9. The view
    ''' answers 1 with V017 while the transfer is unapproved.
    ''' </summary>
    <Fact>
    Public Sub TransferRefusedWhileOneWaitsOrForUnknownEmployee()
        Save()
        Assert.Equal("0", Save("evDateTime=20261215100000")(0))
        Assert.Equal("0", Save("TBLCONTROL/EmpNo=R9")(0))
        Dim arrChg() As String = Save("evOprtnTag=MC", "TBLCONTROL/EmpNo=R9")
        Assert.Equal("0|E001", arrChg(0) & "|" & MessageIDs(arrChg(1)))
        Assert.Equal("0", Query("SELECT COUNT(*) FROM TT_tUnAuth WHERE KeyVal LIKE 'R9|%'"))
        Assert.Equal("1", Query("SELECT COUNT(*) FROM SAM_tEmpTransfer"))
        Dim arrRes() As String = Fetch("evOprtnTag=V")
        Assert.Equal("1|V017", arrRes(0) & "|" & MessageIDs(arrRes(1)))
    End Sub
End Class
