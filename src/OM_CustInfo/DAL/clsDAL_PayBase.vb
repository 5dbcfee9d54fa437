Imports System.Globalization
Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' What the allowance, benefit and leave DAL classes share (OM_DAdetails, OM_PerBenefit, OM_EmpLeave,
''' OM_EmpLFC, OM_SurrenderLev), over the customer-master members their screens were copied with: the
''' answer of a write, the grids of the screen XML a save passes (its values come from the customer
''' master's FnXMLRow), and the stored pay figures a computation
''' reads: the employee's approved basic pay (PAY_tPayMst) and the DA rate in force (PAY_tDAMst).
''' Dates are yyyy-MM-dd.
''' </summary>
Public MustInherit Class clsDAL_PayBase
    Inherits clsDAL_CustomerMaster
    ''' <summary>
    ''' "-1" when a statement changed rows, "0" when it changed none.
    ''' </summary>
    Protected Shared Function FnDone(ByVal intRows As Integer) As String()
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' The rows (ITEMDET) of the grid that field strField of TBLCONTROL holds as XML text; none when
    ''' it is blank.
    ''' </summary>
    Protected Function FnGridRows(ByVal strXML As String, ByVal strField As String) As DataRow()
        Dim drCtl As DataRow = objTdll.FnXMLTableToDS(strXML, "TBLCONTROL").Tables(0).Rows(0)
        If Not drCtl.Table.Columns.Contains(strField) OrElse Convert.ToString(drCtl(strField)).Trim() = "" Then Return {}
        Dim dsGrd As DataSet = objTdll.FnXMLToDS(drCtl(strField))
        Return If(dsGrd.Tables.Contains("ITEMDET"), dsGrd.Tables("ITEMDET").Select(), {})
    End Function

    ''' <summary>
    ''' Replaces the rows of table strTable whose key columns (arrKey: name, value pairs) match with the
    ''' grid rows drGrid, numbered SlNo 1, 2, ... in their order.
    ''' </summary>
    Protected Sub FnSaveGrid(ByVal strUnqID As String, ByVal strTable As String, ByVal drGrid() As DataRow, ByVal ParamArray arrKey() As Object)
        Dim lstWhere As New List(Of String)
        For i As Integer = 0 To arrKey.Length - 2 Step 2
            lstWhere.Add(arrKey(i) & " = @" & arrKey(i))
        Next
        Dim arrParam() As Object = arrKey.Select(Function(o, i) If(i Mod 2 = 0, "@" & o, o)).ToArray()
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & strTable & " WHERE " & String.Join(" AND ", lstWhere), arrParam)
        For intRow As Integer = 0 To drGrid.Length - 1
            Dim dtRow As DataTable = drGrid(intRow).Table.Clone()
            Dim drRow As DataRow = dtRow.Rows.Add(drGrid(intRow).ItemArray)
            For i As Integer = 0 To arrKey.Length - 2 Step 2
                If Not dtRow.Columns.Contains(arrKey(i)) Then dtRow.Columns.Add(arrKey(i), GetType(String))
                drRow(arrKey(i)) = arrKey(i + 1)
            Next
            If Not dtRow.Columns.Contains("SlNo") Then dtRow.Columns.Add("SlNo", GetType(String))
            drRow("SlNo") = (intRow + 1).ToString()
            objTxn.FuncInsertRow(strUnqID, strTable, drRow)
        Next
    End Sub

    ''' <summary>
    ''' An amount as stored: rounded to 0.01, invariant text.
    ''' </summary>
    Protected Shared Function FnAmt(ByVal decVal As Decimal) As String
        Return Math.Round(decVal, 2, MidpointRounding.AwayFromZero).ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The approved basic pay of employee strEmpNo in the pay master (PAY_tPayMst.Basic); Nothing
    ''' when the employee has no approved pay record.
    ''' </summary>
    Protected Function FnBasicPay(ByVal strUnqID As String, ByVal strEmpNo As String) As Object
        Return objTxn.FuncExecScalar(strUnqID, "SELECT Basic FROM PAY_tPayMst WHERE EmpNo = @Emp AND Approve = 'Y'", "@Emp", strEmpNo)
    End Function

    ''' <summary>
    ''' The DA rate in force on strDate: the DAFactor (per cent of basic pay) of the approved rate of
    ''' PAY_tDAMst with the latest DADt not after strDate; Nothing when none is in force yet.
    ''' </summary>
    Protected Function FnDAFactorOn(ByVal strUnqID As String, ByVal strDate As String) As Object
        Return objTxn.FuncExecScalar(strUnqID, "SELECT DAFactor FROM PAY_tDAMst WHERE Approve = 'Y' AND DADt <= @Dt ORDER BY DADt DESC LIMIT 1", "@Dt", strDate)
    End Function
End Class
End Namespace
