Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The leave records of employees (OM_EmpLeave): SAM_tEmpLeave, one per LeaveID ("LVID" + the number
''' of the sequence LVID) with the leave type LevTyp and the balance shown on BalDt, and its grid
''' (TBLCONTROL/LevGrd_GrdXml, ITEMDET rows FromDt, ToDt, GrantDays, TakenDays, Remarks) in
''' SAM_tEmpLeaveDetl. A record waits for approval (Approve "N") until it is approved ("Y"); only
''' approved records count in the balance (clsDAL_LeaveBase).
''' </summary>
Public Class clsDAL_EmpLeave
    Inherits clsDAL_LeaveBase
    Private Const Grid As String = "LevGrd_GrdXml"
    Private strAppLeaveID As String = ""

    ''' <summary>
    ''' Whether employee strEmpNo may take leave of type strLevTyp (privilege leave, PL, on the
    ''' screen) on strDate: "-1" with "Y" when his balance of it that day is above nothing, else "N".
    ''' </summary>
    Public Function FnPLElgble(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strLevTyp As String, ByVal strDate As String) As String()
        Return FnFetch(strUnqID, "SELECT @Elg AS Eligible", "@Elg", If(FnLeaveBalance(strUnqID, strEmpNo, strLevTyp, strDate) > 0, "Y", "N"))
    End Function

    ''' <summary>
    ''' The casual-leave check of FnLvCheck: the answer of FnPLElgble for type strLevTyp.
    ''' </summary>
    Public Function FnChkCLLeave(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strLevTyp As String, ByVal strDate As String) As String()
        Return FnPLElgble(strUnqID, strEmpNo, strLevTyp, strDate)
    End Function

    ''' <summary>
    ''' Records leave strLeaveID of the screen XML (SAM_tEmpLeave and its grid) as waiting for approval
    ''' and takes its number from the sequence LVID: "-1"; "0" when the LeaveID is stored.
    ''' </summary>
    Public Function FnInsLeaveMst(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strBrID As String, ByVal strLeaveID As String, ByVal strXML As String) As String()
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tEmpLeave WHERE LeaveID = @ID", "@ID", strLeaveID)) > 0 Then Return DAComCon.FuncResult("0")
        objTxn.FuncInsertRow(strUnqID, "SAM_tEmpLeave", FnXMLRow(strXML, "SAM_tEmpLeave", "EmpNo", strEmpNo, "BranchId", strBrID, "LeaveID", strLeaveID, "Approve", "N"))
        FnSaveGrid(strUnqID, "SAM_tEmpLeaveDetl", FnGridRows(strXML, Grid), "LeaveID", strLeaveID)
        FnTakeNumber(strUnqID, strLeaveID, "LVID", "LVID")
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Replaces leave strLeaveID of employee strEmpNo and its grid with those of the screen XML while
    ''' it waits for approval: "-1"; "0" when no such leave waits.
    ''' </summary>
    Public Function FnUpdateLVMst(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strBrID As String, ByVal strLeaveID As String, ByVal strXML As String) As String()
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tEmpLeave WHERE LeaveID = @ID AND EmpNo = @Emp AND Approve = 'N'", "@ID", strLeaveID, "@Emp", strEmpNo)) = 0 Then Return DAComCon.FuncResult("0")
        objTxn.FuncUpdateRow(strUnqID, "SAM_tEmpLeave", FnXMLRow(strXML, "SAM_tEmpLeave", "EmpNo", strEmpNo, "BranchId", strBrID, "LeaveID", strLeaveID), "LeaveID")
        FnSaveGrid(strUnqID, "SAM_tEmpLeaveDetl", FnGridRows(strXML, Grid), "LeaveID", strLeaveID)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Removes the approval queue entry objPKID as the customer master's FnDelAuthRec does, and keeps
    ''' the LeaveID its key (EmpNo|DEmpNo|BranchId|LeaveID) names for FnAppLeave.
    ''' </summary>
    Public Shadows Function FnDelAuthRec(ByVal strUnqID As String, ByVal objPKID As Object) As String()
        strAppLeaveID = Convert.ToString(objTxn.FuncExecScalar(strUnqID, "SELECT KeyVal FROM TT_tUnAuth WHERE HDU_PK_ID = @PK", "@PK", objPKID)).Split("|"c).Last()
        Return MyBase.FnDelAuthRec(strUnqID, objPKID)
    End Function

    ''' <summary>
    ''' Approves the waiting leave record of employee strEmpNo that the queue entry removed by
    ''' FnDelAuthRec names: from now it counts in his balance. "-1"; "0" when it does not wait.
    ''' </summary>
    Public Function FnAppLeave(ByVal strUnqID As String, ByVal strEmpNo As String) As String()
        Return FnDone(objTxn.FuncExecNonQuery(strUnqID, "UPDATE SAM_tEmpLeave SET Approve = 'Y' WHERE EmpNo = @Emp AND LeaveID = @ID AND Approve = 'N'", "@Emp", strEmpNo, "@ID", strAppLeaveID))
    End Function

    ''' <summary>
    ''' The grid rows (FromDt, ToDt, GrantDays, TakenDays, Remarks) of leave strLeaveID of employee
    ''' strEmpNo of branch strBrID; "0" when it has none.
    ''' </summary>
    Public Function FnSelLVDetl(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strBrID As String, ByVal strLeaveID As String) As String()
        Return FnFetch(strUnqID, "SELECT d.FromDt, d.ToDt, d.GrantDays, d.TakenDays, d.Remarks FROM SAM_tEmpLeaveDetl d JOIN SAM_tEmpLeave l ON l.LeaveID = d.LeaveID" &
                          " WHERE l.EmpNo = @Emp AND l.BranchId = @Br AND l.LeaveID = @ID ORDER BY d.SlNo", "@Emp", strEmpNo, "@Br", strBrID, "@ID", strLeaveID)
    End Function
End Class
End Namespace
