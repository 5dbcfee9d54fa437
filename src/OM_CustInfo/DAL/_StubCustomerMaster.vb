' TEMPORARY stand-in until branch i8's base is merged; not to be committed.
Imports TTDataAccess.FRW.TTDataAccess
Namespace DAL_CustInfo
Public Class clsDAL_CustomerMaster
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String
    Public Function FuncIsValidProduct(ByVal a As String, ByVal b As String) As String()
        Return DAComCon.FuncResult("-1")
    End Function
    Public Function FuncCUS_sSelShrMemType(ByVal a As String, ByVal b As String) As String
        Dim ds As New DataSet : ds.Tables.Add("Table").Columns.Add("HasRepatriate") : ds.Tables(0).Columns.Add("PrdShrtDesc") : ds.Tables(0).Columns.Add("AutoGenPurp") : ds.Tables(0).Rows.Add("No", "A Class", "ASHR")
        Return New WELNONOFRW.FRW.TTDeveloper.StrManip().FnDSToXML(ds)
    End Function
    Public Function FnFetchChrgeID(ByVal a As String, ByVal b As String) As String()
        Return DAComCon.FuncResult("0")
    End Function
    Public Function FnCusChkBOChildApproval(ByVal a As String, ByVal b As String, ByVal c As String, ByVal d As String, ByVal e As String) As String()
        Return DAComCon.FuncResult("-1")
    End Function
    Public Function FnGetDesc(ByVal a As String, ByVal b As String) As String()
        Return DAComCon.FuncResult("0")
    End Function
End Class
End Namespace
