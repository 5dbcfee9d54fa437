Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.DAL
''' <summary>
''' Look-ups that the customer screens share.
''' </summary>
Public Class clsDAL_CusComFunctions
    Private ReadOnly objTxn As New DAComCon

    ''' <summary>
    ''' "-1" with DataSet XML of constitution strCode (CONSTCODE, CONSTNAME, ConstType) when it is
    ''' approved; "0" when there is no such approved constitution.
    ''' </summary>
    Public Function FuncIsValidConstitution(ByVal strUnqID As String, ByVal strCode As String) As String()
        Return objTxn.FuncGetResult(strUnqID, "SELECT CONSTCODE, CONSTNAME, ConstType FROM CUS_tConstitution WHERE CONSTCODE = @Code AND Approve IN ('Y', 'M')", "-1", "0", "@Code", strCode)
    End Function
End Class
End Namespace
