' TEMPORARY, NOT COMMITTED: stands in for branch i8's clsDAL_CustomerMaster / clsBL_CustomerMaster until it lands.
Imports TTDataAccess.FRW.TTDataAccess
Namespace DAL_CustInfo
Public Class clsDAL_CustomerMaster
    Public Property ScrXmlSchema As String
    Public Function FnGetDescFldBr(ByVal strUnqID As String, ByVal strBrID As String) As String()
        Return DAComCon.FuncResult("-1", "")
    End Function
    Public Function FnDelAuthRec(ByVal strUnqID As String, ByVal intPK As Integer) As String()
        Dim o As New DAComCon
        Return DAComCon.FuncResult(If(o.FuncExecNonQuery(strUnqID, "DELETE FROM TT_tUnAuth WHERE HDU_PK_ID = @P", "@P", intPK) > 0, "-1", "0"))
    End Function
    Public Function FnCusMstAppChk(ParamArray a() As Object) As String
        Return "0"
    End Function
    Public Function FnCusChkChildexist(ParamArray a() As Object) As String()
        Return DAComCon.FuncResult("-1")
    End Function
    Public Function FnDelCusMst(ParamArray a() As Object) As String()
        Return DAComCon.FuncResult("-1")
    End Function
    Public Function FnCusChkBOChildApproval(ParamArray a() As Object) As String()
        Return DAComCon.FuncResult("-1")
    End Function
    Public Function FnCheckChildApprvl(ParamArray a() As Object) As String()
        Return DAComCon.FuncResult("-1")
    End Function
    Public Function FuncCUS_sSelConstitution(ParamArray a() As Object) As String
        Return ""
    End Function
    Public Function FuncCUS_sUPDCusMst(ParamArray a() As Object) As String()
        Return DAComCon.FuncResult("-1")
    End Function
    Public Function FuncIsValidProduct(ParamArray a() As Object) As String()
        Return DAComCon.FuncResult("0")
    End Function
    Public Function FuncCUS_sSelShrMemType(ParamArray a() As Object) As String
        Return ""
    End Function
    Public Function FnFetchChrgeID(ParamArray a() As Object) As String()
        Return DAComCon.FuncResult("0")
    End Function
    Public Function FnFetchRecStatus(ParamArray a() As Object) As String()
        Return DAComCon.FuncResult("0")
    End Function
    Public Function FuncSAM_sSelCust_H(ParamArray a() As Object) As DataSet
        Return New DataSet
    End Function
End Class
End Namespace
Namespace BL_CustInfo
Public Class clsBL_CustomerMaster
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String
End Class
End Namespace
