Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The performance benefits of employees (OM_PerBenefit): SAM_tPreBenefitMst, one per PerBenefitId
''' ("PFID" + the number of the sequence PFID) with the employee's basic pay when it was recorded
''' (OldBasic), and its grids: notable contributions (TBLCONTROL/NotableContriGrd_GrdXml, ITEMDET rows
''' ContriDt, Contribution, Remarks) in SAM_tPreBenefitContri and training (TrainingGrd_GrdXml, rows
''' TrainingName, Institute, FromDt, ToDt) in SAM_tPreBenefitTraining. A record waits for approval
''' (Approve "N") until it is approved ("Y").
''' </summary>
Public Class clsDAL_PerBenefit
    Inherits clsDAL_PayBase
    Private Const BenefitWhere As String = " WHERE EmpNo = @Emp AND PerBenefitId = @ID"

    ''' <summary>
    ''' The notable-contribution rows of benefit strPerBenefitId of employee strEmpNo; "0" when none.
    ''' </summary>
    Public Function FnSelPRBenefitDetl(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strPerBenefitId As String) As String()
        Return FnFetch(strUnqID, "SELECT ContriDt, Contribution, Remarks FROM SAM_tPreBenefitContri" & BenefitWhere & " ORDER BY SlNo", "@Emp", strEmpNo, "@ID", strPerBenefitId)
    End Function

    ''' <summary>
    ''' The training rows of benefit strPerBenefitId of employee strEmpNo; "0" when none.
    ''' </summary>
    Public Function FnSelTrainingDetl(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strPerBenefitId As String) As String()
        Return FnFetch(strUnqID, "SELECT TrainingName, Institute, FromDt, ToDt FROM SAM_tPreBenefitTraining" & BenefitWhere & " ORDER BY SlNo", "@Emp", strEmpNo, "@ID", strPerBenefitId)
    End Function

    ''' <summary>
    ''' Benefit strPerBenefitId of employee strEmpNo (BranchID, OldBasic, Approve); "0" when it is not
    ''' stored.
    ''' </summary>
    Public Function FnSelmain(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strPerBenefitId As String) As String()
        Return FnFetch(strUnqID, "SELECT BranchID, OldBasic, Approve FROM SAM_tPreBenefitMst" & BenefitWhere, "@Emp", strEmpNo, "@ID", strPerBenefitId)
    End Function

    ''' <summary>
    ''' The approved basic pay of employee strEmpNo in the pay master, as OldBasic; "0" when he has no
    ''' approved pay record.
    ''' </summary>
    Public Function FnFetchBasic(ByVal strUnqID As String, ByVal strEmpNo As String) As String()
        Return FnFetch(strUnqID, "SELECT Basic AS OldBasic FROM PAY_tPayMst WHERE EmpNo = @Emp AND Approve = 'Y'", "@Emp", strEmpNo)
    End Function

    ''' <summary>
    ''' Records benefit strPerBenefitId of the screen XML (SAM_tPreBenefitMst and both grids) for
    ''' employee strEmpNo of branch strBrID as waiting for approval and takes its number from the
    ''' sequence PFID: "-1"; "0" when the PerBenefitId is stored.
    ''' </summary>
    Public Function FnInsPerBenefitMst(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strBrID As String, ByVal strPerBenefitId As String, ByVal strXML As String) As String()
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tPreBenefitMst WHERE PerBenefitId = @ID", "@ID", strPerBenefitId)) > 0 Then Return DAComCon.FuncResult("0")
        objTxn.FuncInsertRow(strUnqID, "SAM_tPreBenefitMst", FnXMLRow(strXML, "SAM_tPreBenefitMst", "EmpNo", strEmpNo, "BranchID", strBrID, "PerBenefitId", strPerBenefitId, "Approve", "N"))
        FnSaveGrids(strUnqID, strEmpNo, strPerBenefitId, strXML)
        FnTakeNumber(strUnqID, strPerBenefitId, "PFID", "PFID")
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Replaces benefit strPerBenefitId of employee strEmpNo and its grids with those of the screen XML
    ''' while it waits for approval: "-1"; "0" when no such benefit waits.
    ''' </summary>
    Public Function FnUpdatePRBFMst(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strBrID As String, ByVal strPerBenefitId As String, ByVal strXML As String) As String()
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tPreBenefitMst" & BenefitWhere & " AND Approve = 'N'", "@Emp", strEmpNo, "@ID", strPerBenefitId)) = 0 Then Return DAComCon.FuncResult("0")
        objTxn.FuncUpdateRow(strUnqID, "SAM_tPreBenefitMst", FnXMLRow(strXML, "SAM_tPreBenefitMst", "EmpNo", strEmpNo, "BranchID", strBrID, "PerBenefitId", strPerBenefitId), "PerBenefitId")
        FnSaveGrids(strUnqID, strEmpNo, strPerBenefitId, strXML)
        Return DAComCon.FuncResult("-1")
    End Function

    Private Sub FnSaveGrids(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strPerBenefitId As String, ByVal strXML As String)
        FnSaveGrid(strUnqID, "SAM_tPreBenefitContri", FnGridRows(strXML, "NotableContriGrd_GrdXml"), "EmpNo", strEmpNo, "PerBenefitId", strPerBenefitId)
        FnSaveGrid(strUnqID, "SAM_tPreBenefitTraining", FnGridRows(strXML, "TrainingGrd_GrdXml"), "EmpNo", strEmpNo, "PerBenefitId", strPerBenefitId)
    End Sub

    ''' <summary>
    ''' Approves the benefits of employee strEmpNo of branch strBrID that wait: "1" when it approved
    ''' one, "-1" when none waits.
    ''' </summary>
    Public Function FnPerformMst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpNo As String) As String()
        Return FnDoneOrNothing(objTxn.FuncExecNonQuery(strUnqID, "UPDATE SAM_tPreBenefitMst SET Approve = 'Y' WHERE BranchID = @Br AND EmpNo = @Emp AND Approve = 'N'", "@Br", strBrID, "@Emp", strEmpNo))
    End Function

    ''' <summary>
    ''' Withdraws the benefits of employee strEmpNo of branch strBrID that wait, with their grids: "1"
    ''' when it removed one, "-1" when none waits (the screen reads "-1" as failed).
    ''' </summary>
    Public Function FnPerformMst_Del(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpNo As String) As String()
        Const Waiting As String = " WHERE EmpNo = @Emp AND PerBenefitId IN (SELECT PerBenefitId FROM SAM_tPreBenefitMst WHERE BranchID = @Br AND EmpNo = @Emp AND Approve = 'N')"
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM SAM_tPreBenefitContri" & Waiting, "@Br", strBrID, "@Emp", strEmpNo)
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM SAM_tPreBenefitTraining" & Waiting, "@Br", strBrID, "@Emp", strEmpNo)
        Return FnDoneOrNothing(objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM SAM_tPreBenefitMst WHERE BranchID = @Br AND EmpNo = @Emp AND Approve = 'N'", "@Br", strBrID, "@Emp", strEmpNo))
    End Function

    ''' <summary>
    ''' The screen's reject (strRtrnMsg "R"): withdraws the waiting benefits of the branch and employee of
    ''' the screen XML (SAM_tPreBenefitMst) as FnPerformMst_Del does: "-1"; "0" when none waits. Other
    ''' calls are the customer master's.
    ''' </summary>
    Public Overrides Function FuncCUS_sUPDCusMst(ByVal strUnqID As String, ByVal strXML As String, ByVal AllowOverride As Object, ByVal strRtrnMsg As String,
                                                 ByVal strRtrnPrcd As String, ByVal strOprtn As String, Optional ByVal strCaption As String = "") As String()
        If strRtrnMsg <> "R" Then Return MyBase.FuncCUS_sUPDCusMst(strUnqID, strXML, AllowOverride, strRtrnMsg, strRtrnPrcd, strOprtn, strCaption)
        Dim drBen As DataRow = FnXMLRow(strXML, "SAM_tPreBenefitMst")
        Return DAComCon.FuncResult(If(FnPerformMst_Del(strUnqID, drBen("BranchID"), drBen("EmpNo"))(0) = "1", "-1", "0"))
    End Function

    Private Shared Function FnDoneOrNothing(ByVal intRows As Integer) As String()
        Return DAComCon.FuncResult(If(intRows > 0, "1", "-1"))
    End Function
End Class
End Namespace
