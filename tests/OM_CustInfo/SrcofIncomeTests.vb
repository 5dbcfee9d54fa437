Imports Xunit

''' <summary>
''' The rules that the customer grid screens share (DAL_CusGrid, BL_CusGrid), on the sources of
''' income of a customer (OM_SrcofIncome) through the start.
''' </summary>
Public Class SrcofIncomeTests
    Private Const Scr As String = "OM_SrcofIncome"
    Private Const File As String = "srcofincome_new.xml"
    Private Const Grid As String = "TBLCONTROL/Address_GrdXml"
    ''' <summary>
    ''' ChangedGrid is a one-row grid marked GrdRecStatus U with Salary 65000. Tests pass it whole
    ''' as the grid field of a change.
    ''' </summary>
    Private Const ChangedGrid As String = Grid & "=<NewDataSet><ITEMDET SlNo=""1"" IncSource=""Salary"" Amount=""65000"" GrdRecStatus=""U"" /></NewDataSet>"

    Public Sub New()
        FreshDB()
        AddCustomer()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request(File, arrSet), "false")
    End Function

    Private Function Fetch(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnFetchFrmDB", Request(File, arrSet))
    End Function

    ''' <summary>
    ''' Delete always sends tag D with the example's other values unchanged.
    ''' </summary>
    Private Function Delete() As String()
        Return [Call](Scr, "FnDeleteFrmDB", Request(File, "evOprtnTag=D"))
    End Function

    ''' <summary>
    ''' An unknown customer is refused with V025. Once a new grid waits, opening it for change
    ''' answers V017. A further save at another time is refused with E001, leaving the row at N with
    ''' its single queue entry.
    ''' </summary>
    <Fact>
    Public Sub UnknownCustomerOrGridWaitingAsNewIsRefused()
        Dim arrRes() As String = Fetch("evOprtnTag=N", "CUS_tSrcofIncome/CusId=C999")
        Assert.Equal("0|V025", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Save()
        arrRes = Fetch("evOprtnTag=M")
        Assert.Equal("0|V017", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        arrRes = Save("evDateTime=20261215100500", ChangedGrid)
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("N|1", Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM CUS_tSrcofIncome"))
    End Sub

    ''' <summary>
    ''' The change waits (P001) with the row at M. The M fetch shows the queued 65000 and the V
    ''' fetch shows the stored 60000. Rejection (P004) returns the row to Y with an empty queue. A
    ''' second change, approved (P003), replaces the grid so that Rent is gone from the view, while
    ''' history entry 1 still holds it.
    ''' </summary>
    <Fact>
    Public Sub ChangeWaitsInTheQueueAndTheGridItReplacesGoesToTheHistory()
        SaveApproveFetch(Scr, File, Grid)
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", ChangedGrid)(1)))
        Assert.Equal("M", Query("SELECT Approve FROM CUS_tSrcofIncome"))
        Assert.Contains("65000", Field(Fetch("evOprtnTag=M", Grid & "=")(1), Grid))
        Assert.Contains("60000", Field(Fetch("evOprtnTag=V", Grid & "=")(1), Grid))
        Assert.Equal("P004", MessageIDs(Save("evOprtnTag=R", "evUsrId=CHECKER")(1)))
        Assert.Equal("Y|0", Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM CUS_tSrcofIncome"))
        Save("evOprtnTag=MC", ChangedGrid)
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        Assert.DoesNotContain("Rent", Field(Fetch("evOprtnTag=V", Grid & "=")(1), Grid))
        Dim arrHist() As String = Fetch("evOprtnTag=H", "TBLCONTROLDEF/HDU_PK_ID=1", Grid & "=")
        Assert.Equal("-1", arrHist(0))
        Assert.Contains("Rent", Field(arrHist(1), Grid))
    End Sub

    ''' <summary>
    ''' A delete with nothing saved answers 0 with P019. A waiting new grid is deleted (P002)
    ''' together with its queue entry. Once a grid is approved and carries a waiting change, delete
    ''' answers 0, and the row stays at M with one entry queued.
    ''' </summary>
    <Fact>
    Public Sub OnlyAGridNeverApprovedIsDeleted()
        Dim arrRes() As String = Delete()
        Assert.Equal("0|P019", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Save()
        Assert.Equal("P002", MessageIDs(Delete()(1)))
        Assert.Equal("0|0", Query("SELECT (SELECT COUNT(*) FROM CUS_tSrcofIncome) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth)"))
        SaveApproveFetch(Scr, File, Grid)
        Save("evOprtnTag=MC", ChangedGrid)
        Assert.Equal("0", Delete()(0))
        Assert.Equal("M|1", Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM CUS_tSrcofIncome"))
    End Sub

    ''' <summary>
    ''' With INC01 free of approval, neither the save nor the change queues anything. The approved
    ''' row holds 65000 at once, and the replaced grid lands in the history as one row.
    ''' </summary>
    <Fact>
    Public Sub MenuWithoutApprovalStoresTheGridAtOnce()
        Query("INSERT INTO TT_tMenuApprv VALUES ('INC01', 'N')")
        Save()
        Assert.Equal("Y|0", Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM CUS_tSrcofIncome"))
        Save("evOprtnTag=MC", ChangedGrid)
        Assert.Contains("65000", Query("SELECT Address_GrdXml FROM CUS_tSrcofIncome WHERE Approve = 'Y'"))
        Assert.Equal("1|0", Query("SELECT (SELECT COUNT(*) FROM CUS_tSrcofIncome_H) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth)"))
    End Sub
End Class
