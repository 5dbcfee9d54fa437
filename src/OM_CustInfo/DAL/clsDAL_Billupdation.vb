Namespace DAL_CustInfo
''' <summary>
''' An employee's monthly pay bill (OM_Billupdation): the month's pay in PAY_tSalary as the run wrote it,
''' or entered by hand, changed until the month is posted.
''' </summary>
Public Class clsDAL_Billupdation
    Inherits clsDAL_BillBase

    Public Sub New()
        MyBase.New("PAY_tSalary")
    End Sub

    ''' <summary>
    ''' "-1" with DataSet XML whose first cell is "Y" when branch strBrID's pay of month strMonth of
    ''' strYear is posted to the accounts, else "N".
    ''' </summary>
    Public Function FnValidUpDate(ByVal strUnqID As String, ByVal strBrID As String, ByVal strYear As String, ByVal strMonth As String) As String()
        Return FnPostedAnswer(strUnqID, strBrID, strYear, strMonth)
    End Function
End Class
End Namespace
