Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The transfer of an employee between branches (OM_TransferDetl), kept in SAM_tEmpTransfer: one row per
''' row of the screen's transfer grid (TBLCONTROL/Grdtransfer_GrdXml, ITEMDET rows NewBrID, TransDt,
''' JoinDt, Remarks; SlNo for a stored row), with the branch left and the pay figures of TBLCONTROL
''' (OldBrID, Desig, OldBasic, OldScal, NewScal, OldHra). Approve: "N" waiting, "Y" approved; approval
''' moves the employee to the new branch. The customer-master members come from clsDAL_CustomerMaster.
''' </summary>
Public Class clsDAL_TransferDetl
    Inherits clsDAL_CustomerMaster
    Private Const TransTable As String = "SAM_tEmpTransfer"
    Private Const GridCols As String = "SlNo, NewBrID, TransDt, JoinDt, Remarks, Approve"

    ''' <summary>
    ''' The employee's branch (BranchID), designation (Description) and the pay figures of its last
    ''' approved transfer (Basic, ScaleID as the new scale, OldHra; empty before the first); "0" when
    ''' the employee is not stored.
    ''' </summary>
    Public Function FnEmpDetl(ByVal strUnqID As String, ByVal strEmpNo As String) As String()
        Return FnFetch(strUnqID, "SELECT e.BranchId AS BranchID, e.EmpDesig AS Description, COALESCE(t.OldBasic, '') AS Basic, COALESCE(t.NewScal, '') AS ScaleID, " &
                        "COALESCE(t.OldHra, '') AS OldHra FROM SAM_tEmpMaster e LEFT JOIN " & TransTable & " t ON t.EmpNo = e.EmpNo AND t.SlNo = " &
                        "(SELECT MAX(SlNo) FROM " & TransTable & " WHERE EmpNo = e.EmpNo AND Approve = 'Y') WHERE e.EmpNo = @Emp", "@Emp", strEmpNo)
    End Function

    ''' <summary>
    ''' The employee's transfers with Approve in strStates: table 0 the last one (OldBrID with its name
    ''' OldBrName, Desig, OldBasic, OldScal, OldHra), table 1 the grid rows; "0" when there is none.
    ''' </summary>
    Private Function FnFetchTransfers(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strStates As String) As String()
        Dim strWhere As String = " WHERE EmpNo = @Emp AND Approve IN (" & strStates & ")"
        Dim dsTrans As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT t.OldBrID, COALESCE(b.BrName, '') AS OldBrName, t.Desig, t.OldBasic, t.OldScal, t.OldHra FROM " & TransTable &
                                                          " t LEFT JOIN SAM_tBrMst b ON b.BrID = t.OldBrID WHERE t.SlNo = (SELECT MAX(SlNo) FROM " & TransTable & strWhere & ") AND t.EmpNo = @Emp", "@Emp", strEmpNo)
        If dsTrans.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("0")
        Dim dtGrid As DataTable = objTxn.FuncGetDataSet(strUnqID, "SELECT " & GridCols & " FROM " & TransTable & strWhere & " ORDER BY SlNo", "@Emp", strEmpNo).Tables(0).Copy()
        dtGrid.TableName = "Table1"
        dsTrans.Tables.Add(dtGrid)
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsTrans))
    End Function

    ''' <summary>
    ''' The employee's transfers to change, the waiting one with them.
    ''' </summary>
    Public Function FnFetchtrans(ByVal strUnqID As String, ByVal strEmpNo As String) As String()
        Return FnFetchTransfers(strUnqID, strEmpNo, "'N', 'Y'")
    End Function

    ''' <summary>
    ''' The employee's approved transfers.
    ''' </summary>
    Public Function FnFetchView(ByVal strUnqID As String, ByVal strEmpNo As String) As String()
        Return FnFetchTransfers(strUnqID, strEmpNo, "'Y'")
    End Function

    ''' <summary>
    ''' Stores the grid rows that are not approved transfers of the employee as its waiting transfer,
    ''' after the waiting one it had: "-1"; "0" when the employee is not stored or the grid has no new row.
    ''' </summary>
    Private Function FnStoreTransfer(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strXML As String) As String()
        Dim dtGrid As DataTable = FnScreenGrid(strXML, "Grdtransfer_GrdXml")
        If Not FnEmpExists(strUnqID, strEmpNo) OrElse dtGrid Is Nothing Then Return DAComCon.FuncResult("0")
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TransTable & " WHERE EmpNo = @Emp AND Approve = 'N'", "@Emp", strEmpNo)
        Dim drHead As DataRow = FnScreenRow(strXML, "TBLCONTROL")
        Dim intStored As Integer = 0
        For Each strCol As String In {"EmpNo", "SlNo", "Approve", "OldBrID", "Desig", "OldBasic", "OldScal", "NewScal", "OldHra"}
            If Not dtGrid.Columns.Contains(strCol) Then dtGrid.Columns.Add(strCol, GetType(String))
        Next
        For Each drRow As DataRow In dtGrid.Rows
            If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TransTable & " WHERE EmpNo = @Emp AND SlNo = @Sl", "@Emp", strEmpNo, "@Sl", drRow("SlNo"))) > 0 Then Continue For
            For Each strCol As String In {"OldBrID", "Desig", "OldBasic", "OldScal", "NewScal", "OldHra"}
                drRow(strCol) = drHead(strCol)
            Next
            drRow("EmpNo") = strEmpNo
            drRow("Approve") = "N"
            drRow("SlNo") = objTxn.FuncExecScalar(strUnqID, "SELECT COALESCE(MAX(SlNo), 0) + 1 FROM " & TransTable & " WHERE EmpNo = @Emp", "@Emp", strEmpNo)
            objTxn.FuncInsertRow(strUnqID, TransTable, drRow)
            intStored += 1
        Next
        Return DAComCon.FuncResult(If(intStored > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' A new transfer of the employee, waiting for approval: "-1"; "0" when the employee is not stored,
    ''' a transfer of it is already waiting, or the grid has no new row.
    ''' </summary>
    Public Function FnEmp_sInstrans(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strXML As String) As String()
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TransTable & " WHERE EmpNo = @Emp AND Approve = 'N'", "@Emp", strEmpNo)) > 0 Then
            Return DAComCon.FuncResult("0")
        End If
        Return FnStoreTransfer(strUnqID, strEmpNo, strXML)
    End Function

    ''' <summary>
    ''' Replaces the employee's waiting transfer with the grid's new rows: "-1"; "0" as FnEmp_sInstrans
    ''' without the waiting check.
    ''' </summary>
    Public Function FnUpdateTrans(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strXML As String) As String()
        Return FnStoreTransfer(strUnqID, strEmpNo, strXML)
    End Function

    ''' <summary>
    ''' Approves the employee's waiting transfer and moves the employee to the new branch of its last
    ''' row: "-1"; "0" when no transfer waits.
    ''' </summary>
    Public Function FnAppTrans(ByVal strUnqID As String, ByVal strEmpNo As String) As String()
        Dim objNewBr As Object = objTxn.FuncExecScalar(strUnqID, "SELECT NewBrID FROM " & TransTable & " WHERE EmpNo = @Emp AND Approve = 'N' ORDER BY SlNo DESC LIMIT 1", "@Emp", strEmpNo)
        If objNewBr Is Nothing Then Return DAComCon.FuncResult("0")
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TransTable & " SET Approve = 'Y' WHERE EmpNo = @Emp AND Approve = 'N'", "@Emp", strEmpNo)
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE SAM_tEmpMaster SET BranchId = @Br WHERE EmpNo = @Emp", "@Br", objNewBr, "@Emp", strEmpNo)
        Return DAComCon.FuncResult("-1")
    End Function
End Class
End Namespace
