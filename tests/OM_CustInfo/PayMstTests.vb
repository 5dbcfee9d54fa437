Imports Xunit

''' <summary>
''' The pay master of employees, OM_PayMst, through the start: saved, approved and shown.
''' </summary>
Public Class PayMstTests
    Private Const Scr As String = "OM_PayMst"
    ''' <summary>The officer R2's pay master: bank quarters, no HRA, a cash allowance and group insurance.</summary>
    Friend Shared ReadOnly R2() As String = {"TBLCONTROL/EmpNo=R2", "TBLCONTROL/DEmpNo=R2", "TBLCONTROL/ScaleID=OFF1", "TBLCONTROL/Basic=40000",
        "TBLCONTROL/SplPay=0", "TBLCONTROL/CshAllow=250", "TBLCONTROL/SplAlow=0", "TBLCONTROL/ConveyAlow=800", "TBLCONTROL/Washalow=0", "TBLCONTROL/Qtrs=Y",
        "TBLCONTROL/QrtAllow=1200", "TBLCONTROL/Hra=N", "TBLCONTROL/Gis=120", "TBLCONTROL/Vpf=0", "TBLCONTROL/Rd=0", "TBLCONTROL/NewsAllow=0"}

    Public Sub New()
        FreshDB()
        Staff()
    End Sub

    ''' <summary>
    ''' Employees R1 (a clerk, the employee master's example) and R2 (an officer), saved and approved on
    ''' the employee master, and branch 01's allowance limits (the branch master's example, changed on
    ''' branch 01).
    ''' </summary>
    Friend Shared Sub Staff()
        AddEmployees("SAM_tEmpMaster/EmpDesig=Officer", "SAM_tEmpMaster/SBNO=SB201")
        [Call]("OM_BrMaster", "FnSetToDB", Request("brmaster_new.xml", "evOprtnTag=MC", "TBLCONTROL/BranchId=01", "TBLCONTROL/Branch=Head Office", "TBLCONTROL/BrCode=HO"), "false")
    End Sub

    Friend Shared Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("paymst_new.xml", arrSet), "false")
    End Function

    ''' <summary>
    ''' The pay masters of R1 (the example) and R2, saved and approved.
    ''' </summary>
    Friend Shared Sub ApprovedPay()
        Approved(Scr, "paymst_new.xml")
        Approved(Scr, "paymst_new.xml", R2)
    End Sub

    <Fact>
    Public Sub PayMasterIsSavedApprovedAndShown()
        Assert.Equal("-1", CStr([Call](Scr, "FnFetchFrmDB", Request("paymst_new.xml", "evOprtnTag=N"))(0)))
        Dim arrRes() As String = Save()
        Assert.Equal("-1 P020 N", arrRes(0) & " " & MessageIDs(arrRes(1)) & " " & Query("SELECT Approve FROM PAY_tPayMst WHERE EmpNo = 'R1'"))
        arrRes = [Call](Scr, "FnFetchFrmDB", Request("paymst_new.xml", "evOprtnTag=U", "TBLCONTROLDEF/HDU_PK_ID=9"))
        Assert.Equal("1 V017", arrRes(0) & " " & MessageIDs(arrRes(1)))
        Assert.Equal("P003 P014", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=3")(1)))
        Assert.Equal("Y 0", Query("SELECT Approve || ' ' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM PAY_tPayMst WHERE EmpNo = 'R1'"))
        Dim strReply As String = [Call](Scr, "FnFetchFrmDB", Request("paymst_new.xml", "evOprtnTag=V", "TBLCONTROL/Basic=", "TBLCONTROL/DBsic="))(1)
        Assert.Equal("20000 Clerk scale, stage 5", Field(strReply, "TBLCONTROL/Basic") & " " & Field(strReply, "TBLCONTROL/DBsic"))
    End Sub

    <Fact>
    Public Sub StoredPayIsRefusedAtNAndChangesWaitForApproval()
        ApprovedPay()
        Dim arrN() As String = [Call](Scr, "FnFetchFrmDB", Request("paymst_new.xml", "evOprtnTag=N"))
        Assert.Equal("0 Already Exist", arrN(0) & " " & Field(arrN(1), "ERRMSG//MSGVALUE"))
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "TBLCONTROL/Basic=21000")(1)))
        Assert.Equal("21000 N", Query("SELECT Basic || ' ' || Approve FROM PAY_tPayMst WHERE EmpNo = 'R1'"))
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("paymst_new.xml", "evOprtnTag=M", "TBLCONTROL/BranchId=02"))
        Assert.Equal("1 V017", arrRes(0) & " " & MessageIDs(arrRes(1)))
        arrRes = Save("TBLCONTROL/EmpNo=R9")
        Assert.Equal("0 E001 0", arrRes(0) & " " & MessageIDs(arrRes(1)) & " " & Query("SELECT COUNT(*) FROM TT_tUnAuth WHERE KeyVal LIKE 'R9|%'"))
    End Sub

    <Fact>
    Public Sub UnknownConstitutionIsRefusedOnItsEvent()
        Dim arrRes() As String = [Call](Scr, "FnCallFrmUIEvent", Request("paymst_new.xml", "CUS_tCusMst/ConstCode=XX"), "TXTConstCode", "onchange")
        Assert.Equal("0 V002", arrRes(0) & " " & MessageIDs(arrRes(1)))
    End Sub
End Class
