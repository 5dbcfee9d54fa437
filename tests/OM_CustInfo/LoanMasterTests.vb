Imports Xunit

''' <summary>
''' The employee loan screen, OM_LoanMaster, through the start.
''' </summary>
Public Class LoanMasterTests
    ''' <summary>
    ''' Screen class name used by Save and Fetch.
    ''' </summary>
    Private Const Scr As String = "OM_LoanMaster"

    ''' <summary>
    ''' AddEmployees leaves the next queue entry at 3, the HDU_PK_ID used at approval.
    ''' </summary>
    Public Sub New()
        FreshDB()
        AddEmployees()
    End Sub

    Private Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("loanmaster_new.xml", arrSet), "false")
    End Function

    Private Function Fetch(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnFetchFrmDB", Request("loanmaster_new.xml", arrSet))
    End Function

    <Fact>
    Public Sub LoanSavedApprovedAndFetched()
        ' The first loan number offered is 1.
        Assert.Equal("1", Field(Fetch("evOprtnTag=N", "TBLCONTROL/LoanID=")(1), "TBLCONTROL/LoanID"))
        Dim arrRes() As String = Save()
        Assert.Equal("-1|P020", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=3")(1)))
        ' The stored loan is VEH with instalment 5000 and balance 120000, 24 instalments, approved
        ' Y.
        Assert.Equal("VEH|5000|120000|Y", Query("SELECT LoanType || '|' || InsAmount || '|' || BalAmount || '|' || Approve FROM SAM_tEmpLoan WHERE EmpNo = 'R1' AND LoanID = '1'"))
        arrRes = Fetch("evOprtnTag=M", "TBLCONTROL/FrstIns=", "TBLCONTROL/Outstd=")
        Assert.Equal("-1|5000|120000", arrRes(0) & "|" & Field(arrRes(1), "TBLCONTROL/FrstIns") & "|" & Field(arrRes(1), "TBLCONTROL/Outstd"))
    End Sub

    <Fact>
    Public Sub SecondLoanOfATypeIsRefused()
        Save()
        ' Once a VEH loan exists for R1, even unapproved, an N fetch answers 0. The reply still
        ' contains P020 plus the text "Already Loan Available".
        Dim arrRes() As String = Fetch("evOprtnTag=N")
        Assert.Equal("0|P020", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        Assert.Contains("Already Loan Available", arrRes(1))
        ' The house loan screen also refuses a new VEH loan for R1, so the check covers both
        ' screens.
        Assert.Equal("0", CStr([Call]("OM_HouseLoan", "FnFetchFrmDB", Request("houseloan_new.xml", "evOprtnTag=N", "TBLCONTROL/LoanType=VEH"))(0)))
        ' A different loan type (EDU) or another employee (R2) is accepted.
        Assert.Equal("-1", Fetch("evOprtnTag=N", "TBLCONTROL/LnType=EDU")(0))
        Assert.Equal("-1", Fetch("evOprtnTag=N", "TBLCONTROL/EmpNo=R2")(0))
    End Sub

    <Fact>
    Public Sub BothLoanScreensNumberFromOneSequence()
        Save()
        ' The house loan screen offers LoanID 2 after one loan master save, so both screens number
        ' from one sequence.
        Assert.Equal("2", Field([Call]("OM_HouseLoan", "FnFetchFrmDB", Request("houseloan_new.xml", "evOprtnTag=N"))(1), "TBLCONTROL/LoanID"))
        Save("evDateTime=20261215100000", "TBLCONTROL/EmpNo=R2", "TBLCONTROL/DEmpNo=Anil Sharma")
        Assert.Equal("R1 1|R2 2", Query("SELECT group_concat(EmpNo || ' ' || LoanID, '|') FROM SAM_tEmpLoan"))
    End Sub

    <Fact>
    Public Sub ChangeWaitsUntilApproval()
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=3")
        ' Outstd is stored in BalAmount. The change waits as an M row beside the approved Y row,
        ' and an M fetch answers V017 until approval leaves one Y row at 100000.
        Assert.Equal("P001", MessageIDs(Save("evOprtnTag=MC", "TBLCONTROL/Outstd=100000")(1)))
        Assert.Equal("Y 120000|M 100000", Query("SELECT group_concat(Approve || ' ' || BalAmount, '|') FROM SAM_tEmpLoan"))
        Assert.Equal("V017", MessageIDs(Fetch("evOprtnTag=M")(1)))
        Save("evOprtnTag=A", "evUsrId=CHECKER")
        Assert.Equal("Y 100000", Query("SELECT group_concat(Approve || ' ' || BalAmount, '|') FROM SAM_tEmpLoan"))
    End Sub

    <Fact>
    Public Sub FailedSaveAndChangeAreRefused()
        ' An unknown employee answers 0 and queues nothing. A change of loan 9, which was never
        ' saved, answers 0.
        Assert.Equal("0|0", Save("TBLCONTROL/EmpNo=R999")(0) & "|" & Query("SELECT COUNT(*) FROM TT_tUnAuth"))
        Assert.Equal("0", Save("evOprtnTag=MC", "TBLCONTROL/LoanID=9")(0))
    End Sub
End Class
