Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' What the DAL classes of the investment, renewal and share account screens share besides the
''' customer-master look-ups they inherit (with the screen's row out of its XML and the answers of a
''' select): the answer of a one-row select and the stamps of a save.
''' </summary>
Public MustInherit Class clsDAL_InvestBase
    Inherits clsDAL_CustomerMaster
    Protected ReadOnly objUna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

    ''' <summary>
    ''' A select of one row (a LEFT JOIN on "(SELECT 1)") whose column Found is 1 when it found the
    ''' record: "-1" when it did, else "0" with the row of empty values.
    ''' </summary>
    Protected Function FnOneRow(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As String()
        Dim arrRes() As String = FnSelect(strUnqID, strSQL, arrParam)
        If objTdll.FnXMLToDS(arrRes(1)).Tables(0).Rows(0)("Found") = "0" Then arrRes(0) = "0"
        Return arrRes
    End Function

    ''' <summary>
    ''' Sets the columns of drRow named in arrSet (name, value, name, value ...), adding those it
    ''' lacks.
    ''' </summary>
    Protected Sub FnStamp(ByVal drRow As DataRow, ByVal ParamArray arrSet() As String)
        For i As Integer = 0 To arrSet.Length - 2 Step 2
            If Not drRow.Table.Columns.Contains(arrSet(i)) Then drRow.Table.Columns.Add(arrSet(i), GetType(String))
            drRow(arrSet(i)) = arrSet(i + 1)
        Next
    End Sub

    ''' <summary>
    ''' "-1" with seller code strSellerCode as SellerCode (the asset template's description look-up;
    ''' this build keeps no sellers).
    ''' </summary>
    Public Function FnGetDesc(ByVal strUnqID As String, ByVal strSellerCode As String) As String()
        Return FnSelect(strUnqID, "SELECT @Seller AS SellerCode", "@Seller", strSellerCode)
    End Function

    ''' <summary>
    ''' The answer of an act on a stored record as these screens read it: "1" when a row was
    ''' acted on, "-1" when there was none (they take "-1" as the failure).
    ''' </summary>
    Protected Function FnActed(ByVal intRows As Integer) As String()
        Return DAComCon.FuncResult(If(intRows > 0, "1", "-1"))
    End Function
End Class
End Namespace
