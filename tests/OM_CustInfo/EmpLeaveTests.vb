Imports Xunit

''' <summary>
''' The leave records of employees, OM_EmpLeave, through the start: the leave balance and the
''' privilege-leave check it rests on.
''' </summary>
Public Class EmpLeaveTests
    Private Const Scr As String = "OM_EmpLeave"
    ''' <summary>
    ''' A grid line from 2026-03-01 to 2026-03-08 with 7.5 days taken and none granted, added to a
    ''' save as one more setting.
    ''' </summary>
    Friend Const Taken As String = "TBLCONTROL/LevGrd_GrdXml=<NewDataSet><ITEMDET FromDt=""2026-03-01"" ToDt=""2026-03-08"" GrantDays=""0"" TakenDays=""7.5"" /></NewDataSet>"

    Public Sub New()
        FreshDB()
    End Sub

    ''' <summary>
    ''' Shared so that ApprovedGrant, itself shared and called from EmpLFCTests, can save without an
    ''' instance.
    ''' </summary>
    Friend Shared Function Save(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request("empleave_new.xml", arrSet), "false")
    End Function

    Private Shared Function Balance(ParamArray arrSet() As String) As String()
        ' A new-entry fetch that appends evOprtnTag=N after the caller's settings, such as BalDt
        ' or LevTyp, and reports the balance for them.
        Return [Call](Scr, "FnFetchFrmDB", Request("empleave_new.xml", arrSet.Concat({"evOprtnTag=N"}).ToArray()))
    End Function

    ''' <summary>
    ''' The example's 30 days of privilege leave granted from 2026-01-01, saved and approved.
    ''' </summary>
    Friend Shared Sub ApprovedGrant()
        ' Uses the default queue entry, so the approval picks up the grant just saved.
        Save()
        Save("evOprtnTag=A", "evUsrId=CHECKER")
    End Sub

    <Fact>
    Public Sub LeaveIsSavedApprovedAndCounted()
        Dim arrRes() As String = Balance()
        ' Before any grant, the balance fetch answers with status 0 and the same code the save
        ' then returns.
        Assert.Equal("0 P020", arrRes(0) & " " & MessageIDs(arrRes(1)))
        Assert.Equal("P020", MessageIDs(Save()(1)))
        Assert.Equal("N|30", Query("SELECT l.Approve || '|' || d.GrantDays FROM SAM_tEmpLeave l JOIN SAM_tEmpLeaveDetl d ON d.LeaveID = l.LeaveID"))
        Assert.Equal("P003", MessageIDs(Save("evOprtnTag=A", "evUsrId=CHECKER")(1)))
        arrRes = Balance()
        ' After approval the balance is the 30 granted, and the next proposed leave ID is LVID2.
        Assert.Equal("-1 30 LVID2", arrRes(0) & " " & Field(arrRes(1), "SAM_tEmpLeave/BalDays") & " " & Field(arrRes(1), "SAM_tEmpLeave/LeaveID"))
        Assert.Contains("Privilege leave of 2026", Field([Call](Scr, "FnFetchFrmDB", Request("empleave_new.xml", "evOprtnTag=M"))(1), "TBLCONTROL/LevGrd_GrdXml"))
    End Sub

    <Fact>
    Public Sub BalanceIsGrantedLessTakenInApprovedLeaveUpToTheDate()
        ApprovedGrant()
        ' A second record, LVID2 with queue entry 2, takes 7.5 days; while it waits the balance
        ' stays 30, so waiting leave does not count.
        Save("SAM_tEmpLeave/LeaveID=LVID2", "TBLCONTROLDEF/HDU_PK_ID=2", Taken)
        Assert.Equal("30", Field(Balance()(1), "SAM_tEmpLeave/BalDays"))
        Save("evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=2")
        Dim strReply As String = Balance()(1)
        ' Once approved, 30 − 7.5 = 22.5, reported as 22 whole days and 0.5 fractional.
        Assert.Equal("22 0.5", Field(strReply, "SAM_tEmpLeave/BalDays") & " " & Field(strReply, "SAM_tEmpLeave/BalFrcDays"))
        ' On 2026-02-01, before the leave starting 2026-03-01, the balance is still 30.
        Assert.Equal("30", Field(Balance("SAM_tEmpLeave/BalDt=2026-02-01")(1), "SAM_tEmpLeave/BalDays"))
        ' On 2025-12-31, before the 2026-01-01 grant, type CL shows a balance of 0, while the
        ' example's own type answers with status 0 instead.
        Assert.Equal("0", Field(Balance("SAM_tEmpLeave/BalDt=2025-12-31", "SAM_tEmpLeave/LevTyp=CL")(1), "SAM_tEmpLeave/BalDays"))
        Assert.Equal("0", Balance("SAM_tEmpLeave/BalDt=2025-12-31")(0))
    End Sub

    <Fact>
    Public Sub StoredLeaveIsNotSavedAgainAndApprovedLeaveNotChanged()
        ApprovedGrant()
        Dim arrRes() As String = Save()
        Assert.Equal("0 P020", arrRes(0) & " " & MessageIDs(arrRes(1)))
        ' A change adding taken days to the approved grant is refused, and GrantDays stays 30.
        Assert.Equal("0", Save("evOprtnTag=MC", Taken)(0))
        Assert.Equal("30", Query("SELECT GrantDays FROM SAM_tEmpLeaveDetl"))
    End Sub

    <Fact>
    Public Sub RejectRemovesTheWaitingSaveFromTheQueue()
        Save()
        Dim arrRes() As String = Save("evOprtnTag=R", "evUsrId=CHECKER")
        ' Rejection succeeds and removes the waiting save's queue entry.
        Assert.Equal("-1 P004 0", arrRes(0) & " " & MessageIDs(arrRes(1)) & " " & Query("SELECT COUNT(*) FROM TT_tUnAuth"))
    End Sub

    <Fact>
    Public Sub RefusedApprovalKeepsTheQueueEntry()
        Save()
        Dim arrRes() As String = Save("evOprtnTag=A", "evUsrId=CHECKER", "SAM_tEmpLeave/EmpNo=R9")
        ' Approval for the unknown employee R9 fails, leaving the record unapproved and its queue
        ' entry in place.
        Assert.Equal("0 E001 N|1", arrRes(0) & " " & MessageIDs(arrRes(1)) & " " & Query("SELECT Approve || '|' || (SELECT COUNT(*) FROM TT_tUnAuth) FROM SAM_tEmpLeave"))
    End Sub

    <Fact>
    Public Sub ApprovalApprovesTheLeaveOfItsQueueEntryOnly()
        ApprovedGrant()
        Save("SAM_tEmpLeave/LeaveID=LVID2", Taken.Replace("7.5", "3"))
        Save("evOprtnTag=R", "evUsrId=CHECKER", "SAM_tEmpLeave/LeaveID=LVID2")
        Save("SAM_tEmpLeave/LeaveID=LVID3", Taken)
        ' LVID2, taking 3 days, is rejected and LVID3, taking 7.5, is approved through queue entry
        ' 3, so only LVID3 changes to Y.
        Save("evOprtnTag=A", "evUsrId=CHECKER", "SAM_tEmpLeave/LeaveID=LVID3", "TBLCONTROLDEF/HDU_PK_ID=3")
        Assert.Equal("LVID1 Y|LVID2 N|LVID3 Y", Query("SELECT group_concat(LeaveID || ' ' || Approve, '|') FROM (SELECT * FROM SAM_tEmpLeave ORDER BY LeaveID)"))
        Dim strReply As String = Balance()(1)
        ' Only approved leave counts: 30 − 7.5 = 22.5, and the rejected 3 days are not taken off.
        Assert.Equal("22 0.5", Field(strReply, "SAM_tEmpLeave/BalDays") & " " & Field(strReply, "SAM_tEmpLeave/BalFrcDays"))
    End Sub
End Class
