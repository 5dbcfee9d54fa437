Imports Xunit

''' <summary>
''' The monthly pay bill, OM_Billupdation, through the start: the run's bill fetched and changed, its
''' totals recomputed, and no change once the month is posted.
''' </summary>
Public Class BillupdationTests
    ''' <summary>
    ''' Screen name passed to every [Call] in this class.
    ''' </summary>
    Private Const Scr As String = "OM_Billupdation"

    ''' <summary>
    ''' Each fact starts with a payroll and its run, which leave employee R1's bill for the run's
    ''' month.
    ''' </summary>
    Public Sub New()
        FreshDB()
        PayProcessTests.Payroll()
        PayProcessTests.Run()
    End Sub

    ''' <summary>
    ''' Routes by the operation tag. With no tag, M or V it fetches; any other tag saves. MC or NC
    ''' is not a substring of the checked string, so those tags save.
    ''' </summary>
    Private Shared Function Bill(ParamArray arrSet() As String) As String()
        Dim strTag As String = arrSet.FirstOrDefault(Function(s) s.StartsWith("evOprtnTag="))
        Return If(strTag Is Nothing OrElse "evOprtnTag=M evOprtnTag=V".Contains(strTag),
                  [Call](Scr, "FnFetchFrmDB", Request("billupdation_new.xml", arrSet)), [Call](Scr, "FnSetToDB", Request("billupdation_new.xml", arrSet), "false"))
    End Function

    <Fact>
    Public Sub BillIsFetchedChangedAndShown()
        Dim strReply As String = Bill()(1)
        ' Net pay is earnings less deductions: 33250 - 10210 = 23040.
        Assert.Equal("33250.00 10210.00 23040.00 950.00", String.Join(" ", {"TotEar", "TotDedu", "NetPay", "ScrInt"}.Select(Function(c) Field(strReply, "TBLCONTROL/" & c))))
        ' An MC on this bill is stored at once (-1, P001).
        Dim arrRes() As String = Bill("evOprtnTag=MC", "TBLCONTROL/LIC=500", "TBLCONTROL/BRRmrk=LIC premium from December")
        Assert.Equal("-1 P001", arrRes(0) & " " & MessageIDs(arrRes(1)))
        strReply = Bill("evOprtnTag=V")(1)
        ' Adding LIC 500 gives deductions 10210 + 500 = 10710 and net 33250 - 10710 = 22540. Basic
        ' stays 20000 and the remark is kept.
        Assert.Equal("500.00 10710.00 22540.00 20000.00 LIC premium from December", String.Join(" ", {"LIC", "TotDedu", "NetPay", "Basic", "BRRmrk"}.Select(Function(c) Field(strReply, "TBLCONTROL/" & c))))
    End Sub

    <Fact>
    Public Sub BillOfAPostedMonthIsNotChanged()
        ' A new bill for R2 in month 11 with LIC 10 later stores net pay 1000 - 10 = 990.
        Bill("evOprtnTag=NC", "TBLCONTROL/EmpNo=R2", "TBLCONTROL/month=11", "TBLCONTROL/Basic=1000")
        Bill("evOprtnTag=MC", "TBLCONTROL/EmpNo=R2", "TBLCONTROL/month=11", "TBLCONTROL/LIC=10")
        Assert.Equal("1000.00 10.00 990.00", Query("SELECT Basic || ' ' || LIC || ' ' || NetPay FROM PAY_tSalary WHERE EmpNo = 'R2' AND Month = 11"))
        ' A new bill built from the example's own values is refused.
        Assert.Equal("0", Bill("evOprtnTag=NC")(0))
        FASExecutionTests.Post()
        Dim arrRes() As String = Bill()
        ' After posting, the fetch fails and names the posting as the reason.
        Assert.Equal("0 Can Not Update After FASPosting", arrRes(0) & " " & Field(arrRes(1), "ERRMSG//MSGVALUE"))
        arrRes = Bill("evOprtnTag=MC", "TBLCONTROL/LIC=500")
        ' The reply still says "sent for approval", but R1's stored LIC stays 0.00.
        Assert.Equal("0 Record created and sent for approval 0.00", arrRes(0) & " " & Field(arrRes(1), "ERRMSG//MSGVALUE") & " " & Query("SELECT LIC FROM PAY_tSalary WHERE EmpNo = 'R1'"))
        Assert.Equal("-1", Bill("evOprtnTag=V")(0))
    End Sub

    <Fact>
    Public Sub BillIsRefusedInABranchNotTheEmployees()
        ' A new bill entered from branch 02 for R2 is refused and stores no month 11 row.
        Dim arrRes() As String = Bill("evOprtnTag=NC", "TBLCONTROL/BranchId=02", "TBLCONTROL/EmpNo=R2", "TBLCONTROL/month=11", "TBLCONTROL/Basic=1000")
        Assert.Equal("0 0", arrRes(0) & " " & Query("SELECT COUNT(*) FROM PAY_tSalary WHERE Month = 11"))
        FASExecutionTests.Post()
        Const PostedBill As String = "SELECT BranchID || ' ' || LIC || ' ' || NetPay FROM PAY_tSalary WHERE EmpNo = 'R1'"
        ' A change from branch 02 is refused, and R1's posted bill stays in branch 01 with its
        ' original values.
        Assert.Equal("0 01 0.00 23040.00", Bill("evOprtnTag=MC", "TBLCONTROL/BranchId=02", "TBLCONTROL/LIC=950")(0) & " " & Query(PostedBill))
        ' R1 moves to branch 02: his bill of the month posted in 01 stays as posted.
        Approved("OM_TransferDetl", "transferdetl_new.xml", "TBLCONTROL/Grdtransfer_GrdXml=<NewDataSet><ITEMDET NewBrID=""02"" TransDt=""2027-01-02"" /></NewDataSet>")
        ' Even after R1's master moves to branch 02, the change is still refused and the posted
        ' bill is unchanged.
        Assert.Equal("0 01 0.00 23040.00 02", Bill("evOprtnTag=MC", "TBLCONTROL/BranchId=02", "TBLCONTROL/LIC=950")(0) & " " & Query(PostedBill) & " " & Query("SELECT BranchId FROM SAM_tEmpMaster WHERE EmpNo = 'R1'"))
    End Sub
End Class
