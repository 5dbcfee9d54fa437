Imports Xunit

''' <summary>
''' The employee housing loan screen, OM_HouseLoan, through the start.
''' </summary>
Public Class HouseLoanTests
    ''' <summary>
    ''' Screen class name used by Save and the fetches in this class.
    ''' </summary>
    Private Const Scr As String = "OM_HouseLoan"

    ''' <summary>
    ''' AddEmployees saves and approves R1 and R2, so this test's first queue entry is 3, which is
    ''' the HDU_PK_ID given at approval.
    ''' </summary>
    Public Sub New()
        FreshDB()
        AddEmployees()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("houseloan_new.xml", arrSet), "false")
    End Function

    <Fact>
    Public Sub LoanSavedApprovedAndFetched()
        Assert.Equal("P020", MessageIDs(Save()(1)))
        ' The new loan is looked up by EmpNo R1 and LoanID 2. It has type HBL and waits with
        ' Approve N.
        Assert.Equal("HBL|N", Query("SELECT LoanType || '|' || Approve FROM SAM_tEmpLoan WHERE EmpNo = 'R1' AND LoanID = '2'"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=3")(1)))
        Dim arrRes() As String = [Call](Scr, "FnFetchFrmDB", Request("houseloan_new.xml", "evOprtnTag=V", "TBLCONTROL/InsAmount=", "TBLCONTROL/BalAmount="))
        Assert.Equal("-1|10000|1200000", arrRes(0) & "|" & Field(arrRes(1), "TBLCONTROL/InsAmount") & "|" & Field(arrRes(1), "TBLCONTROL/BalAmount"))
    End Sub

    <Fact>
    Public Sub RejectDropsTheWaitingLoan()
        Save()
        ' Rejection removes both the waiting loan and its queue entry. An N fetch for R1 then
        ' succeeds again.
        Assert.Equal("P004", MessageIDs(Save("evOprtnTag=R", "evUsrId=CHECKER")(1)))
        Assert.Equal("0|0", Query("SELECT (SELECT COUNT(*) FROM SAM_tEmpLoan) || '|' || (SELECT COUNT(*) FROM TT_tUnAuth)"))
        Assert.Equal("-1", CStr([Call](Scr, "FnFetchFrmDB", Request("houseloan_new.xml", "evOprtnTag=N"))(0)))
    End Sub

    <Fact>
    Public Sub FailedSaveAndChangeAreRefused()
        ' An unknown employee answers 0 with E001. A change (MC) of loan 9, which was never saved,
        ' answers 0.
        Dim arrRes() As String = Save("TBLCONTROL/EmpNo=R999")
        Assert.Equal("0|E001", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("0", Save("evOprtnTag=MC", "TBLCONTROL/LoanID=9")(0))
    End Sub
End Class
