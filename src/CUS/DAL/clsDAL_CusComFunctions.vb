Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.DAL
''' <summary>
''' Look-ups that the customer screens share.
''' </summary>
Public Class clsDAL_CusComFunctions
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' "-1" with DataSet XML of constitution strCode (CONSTCODE, CONSTNAME, ConstType) when it is
    ''' approved; "0" when there is no such approved constitution.
    ''' </summary>
    Public Function FuncIsValidConstitution(ByVal strUnqID As String, ByVal strCode As String) As String()
        Dim dsCon As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT CONSTCODE, CONSTNAME, ConstType FROM CUS_tConstitution WHERE CONSTCODE = @Code AND Approve IN ('Y', 'M')", "@Code", strCode)
        If dsCon.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("0")
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsCon))
    End Function
End Class
End Namespace
