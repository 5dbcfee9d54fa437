Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The employee members of the customer master's DAL, which the employee master screen (OM_EmpMaster)
''' calls, and what the employee and branch DALs that inherit this class share. SAM_tEmpMaster holds an
''' employee by EmpNo, its grids SAM_tEmpQualification, SAM_tEmpDependent and SAM_tEmpLanguage one row
''' per grid row (SlNo). Approve: "N" new and waiting, "M" a change waiting, "Y" approved. The screen
''' XML given is the screen's DataSet (SAM_tEmpMaster, TBLCONTROL with the grids as ITEMDET XML text).
''' </summary>
Partial Public Class clsDAL_CustomerMaster
    Private Const EmpTable As String = "SAM_tEmpMaster"

    ''' <summary>
    ''' The employee types: type, its number sequence, the prefix of its numbers.
    ''' </summary>
    Private Shared ReadOnly arrEmpTypes(,) As String = {{"Regular", "Empno", "R"}, {"Contract", "Cont", "C"}, {"DDC", "DDC", "D"},
                                                        {"JewelAppraiser", "JAPP", "JA"}, {"TemporaryStaff", "TEMSTAFF", "TS"}}

    ''' <summary>
    ''' The grids of the employee master: grid column of TBLCONTROL, table, the columns fetched.
    ''' </summary>
    Private Shared ReadOnly arrEmpGrids(,) As String = {
        {"GrdQulification_GrdXml", "SAM_tEmpQualification", "SlNo, Qualification, Institution, YearOfPass, Percentage"},
        {"GrdFamily_GrdXml", "SAM_tEmpDependent", "SlNo, DepName, Relation, DepDOB, Occupation, DepIncome"},
        {"GrdLang_GrdXml", "SAM_tEmpLanguage", "SlNo, Language, CanRead, CanWrite, CanSpeak"}}

    ''' <summary>
    ''' Row 0 of table strTable of the screen DataSet XML strXML.
    ''' </summary>
    Protected Function FnScreenRow(ByVal strXML As String, ByVal strTable As String) As DataRow
        Return objTdll.FnXMLToDS(strXML).Tables(strTable).Rows(0)
    End Function

    ''' <summary>
    ''' The rows (ITEMDET) of the grid held as XML text in TBLCONTROL column strGridCol; Nothing when the
    ''' grid is empty.
    ''' </summary>
    Protected Function FnScreenGrid(ByVal strXML As String, ByVal strGridCol As String) As DataTable
        Dim dsGrid As DataSet = objTdll.FnXMLToDS(Convert.ToString(FnScreenRow(strXML, "TBLCONTROL")(strGridCol)))
        Return If(dsGrid.Tables.Count = 0, Nothing, dsGrid.Tables(0))
    End Function

    ''' <summary>
    ''' True when the employee strEmpNo is stored.
    ''' </summary>
    Protected Function FnEmpExists(ByVal strUnqID As String, ByVal strEmpNo As String) As Boolean
        Return CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & EmpTable & " WHERE EmpNo = @Emp", "@Emp", strEmpNo)) > 0
    End Function

    ''' <summary>
    ''' Replaces the rows of strTable of the employee with the rows of the grid strGridCol, numbered
    ''' SlNo 1, 2, ... in grid order; strBrID, when given, goes into their BranchId.
    ''' </summary>
    Protected Sub FnStoreGrid(ByVal strUnqID As String, ByVal strXML As String, ByVal strGridCol As String, ByVal strTable As String, ByVal strEmpNo As String, Optional ByVal strBrID As String = Nothing)
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & strTable & " WHERE EmpNo = @Emp", "@Emp", strEmpNo)
        Dim dtGrid As DataTable = FnScreenGrid(strXML, strGridCol)
        If dtGrid Is Nothing Then Return
        For Each strCol As String In {"EmpNo", "SlNo", "BranchId"}
            If Not dtGrid.Columns.Contains(strCol) Then dtGrid.Columns.Add(strCol, GetType(String))
        Next
        For intRow As Integer = 0 To dtGrid.Rows.Count - 1
            dtGrid.Rows(intRow)("EmpNo") = strEmpNo
            dtGrid.Rows(intRow)("SlNo") = (intRow + 1).ToString()
            If strBrID IsNot Nothing Then dtGrid.Rows(intRow)("BranchId") = strBrID
            objTxn.FuncInsertRow(strUnqID, strTable, dtGrid.Rows(intRow))
        Next
    End Sub

    ''' <summary>
    ''' Takes the number strID (strPrefix, in any case, + the number the new screen showed) into the
    ''' sequence strPurpose of branch strBrID, so that the next new screen shows the one after it.
    ''' </summary>
    Protected Sub FnTakeNumber(ByVal strUnqID As String, ByVal strID As String, ByVal strPrefix As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim lngNum As Long
        If strID.StartsWith(strPrefix, StringComparison.OrdinalIgnoreCase) AndAlso Long.TryParse(strID.Substring(strPrefix.Length), lngNum) Then
            objSeq.SetNextValue(strUnqID, lngNum.ToString(), strPurpose, "", strBrID)
        End If
    End Sub

    ''' <summary>
    ''' Writes the employee row of the screen and its three grids; Approve becomes strApprove.
    ''' </summary>
    Private Sub FnStoreEmp(ByVal strUnqID As String, ByVal strXML As String, ByVal drEmp As DataRow, ByVal strApprove As String, ByVal blnNew As Boolean)
        If Not drEmp.Table.Columns.Contains("Approve") Then drEmp.Table.Columns.Add("Approve", GetType(String))
        drEmp("Approve") = strApprove
        If blnNew Then objTxn.FuncInsertRow(strUnqID, EmpTable, drEmp) Else objTxn.FuncUpdateRow(strUnqID, EmpTable, drEmp, "EmpNo")
        For intGrid As Integer = 0 To arrEmpGrids.GetUpperBound(0)
            FnStoreGrid(strUnqID, strXML, arrEmpGrids(intGrid, 0), arrEmpGrids(intGrid, 1), drEmp("EmpNo"))
        Next
    End Sub

    ''' <summary>
    ''' Stores a new employee, waiting for approval ("N"), with its grids, and takes its number into the
    ''' sequence of its type: "-1"; "0" when the EmpNo is empty or already stored.
    ''' </summary>
    Public Function FuncCus_sInsCusMst_EMP(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drEmp As DataRow = FnScreenRow(strXML, EmpTable)
        Dim strEmpNo As String = Convert.ToString(drEmp("EmpNo"))
        If strEmpNo = "" OrElse FnEmpExists(strUnqID, strEmpNo) Then Return DAComCon.FuncResult("0")
        For intType As Integer = 0 To arrEmpTypes.GetUpperBound(0)
            If Convert.ToString(drEmp("EmpType")) = arrEmpTypes(intType, 0) Then FnTakeNumber(strUnqID, strEmpNo, arrEmpTypes(intType, 2), arrEmpTypes(intType, 1))
        Next
        FnStoreEmp(strUnqID, strXML, drEmp, "N", True)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Changes the stored employee strEmpNo to the screen's values and grids: "-1", its Approve "M"
    ''' (a new employee not yet approved stays "N"); "0" when it is not stored.
    ''' </summary>
    Public Function FuncCus_sUpdateEmpMst(ByVal strUnqID As String, ByVal strXML As String, ByVal strEmpNo As String) As String()
        Dim objState As Object = objTxn.FuncExecScalar(strUnqID, "SELECT Approve FROM " & EmpTable & " WHERE EmpNo = @Emp", "@Emp", strEmpNo)
        If objState Is Nothing Then Return DAComCon.FuncResult("0")
        Dim drEmp As DataRow = FnScreenRow(strXML, EmpTable)
        drEmp("EmpNo") = strEmpNo
        FnStoreEmp(strUnqID, strXML, drEmp, If(CStr(objState) = "N", "N", "M"), False)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Approves the waiting employee strEmpNo of branch strBrID: "-1"; "0" when none waits.
    ''' </summary>
    Public Function FnAppEmpMst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpNo As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & EmpTable & " SET Approve = 'Y' WHERE EmpNo = @Emp AND BranchId = @Br AND Approve IN ('N', 'M')",
                                                            "@Emp", strEmpNo, "@Br", strBrID)
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' Removes the approval queue entry HDU_PK_ID = objPKID (as text or a number), before the screen
    ''' applies the approval itself: "-1"; "0" when there is none.
    ''' </summary>
    Public Function FnDelAuthRec(ByVal strUnqID As String, ByVal objPKID As Object) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM TT_tUnAuth WHERE HDU_PK_ID = @PK", "@PK", objPKID)
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' The personal record of the employee (the columns of SAM_tEmpMaster); "0" when it is
    ''' not stored.
    ''' </summary>
    Public Function FNFtchEmpPersonal(ByVal strUnqID As String, ByVal strEmpNo As String) As String()
        Return FnFetch(strUnqID, "SELECT * FROM " & EmpTable & " WHERE EmpNo = @Emp", "@Emp", strEmpNo)
    End Function

    ''' <summary>
    ''' The rows of grid intGrid of the employee ("-1", none or more); "0" when the employee is not
    ''' stored.
    ''' </summary>
    Private Function FnFetchEmpGrid(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal intGrid As Integer) As String()
        If Not FnEmpExists(strUnqID, strEmpNo) Then Return DAComCon.FuncResult("0")
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(objTxn.FuncGetDataSet(strUnqID, "SELECT " & arrEmpGrids(intGrid, 2) & " FROM " & arrEmpGrids(intGrid, 1) &
                                                                                      " WHERE EmpNo = @Emp ORDER BY SlNo", "@Emp", strEmpNo)))
    End Function

    ''' <summary>
    ''' The qualification grid of the employee.
    ''' </summary>
    Public Function FNFetchQualification(ByVal strUnqID As String, ByVal strEmpNo As String) As String()
        Return FnFetchEmpGrid(strUnqID, strEmpNo, 0)
    End Function

    ''' <summary>
    ''' The family (dependants) grid of the employee.
    ''' </summary>
    Public Function FNFetchEmpDep(ByVal strUnqID As String, ByVal strEmpNo As String) As String()
        Return FnFetchEmpGrid(strUnqID, strEmpNo, 1)
    End Function

    ''' <summary>
    ''' The language grid of the employee.
    ''' </summary>
    Public Function FNFetchLang(ByVal strUnqID As String, ByVal strEmpNo As String) As String()
        Return FnFetchEmpGrid(strUnqID, strEmpNo, 2)
    End Function
End Class
End Namespace
