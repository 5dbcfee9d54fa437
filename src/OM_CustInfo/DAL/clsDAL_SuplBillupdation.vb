Namespace DAL_CustInfo
''' <summary>
''' An employee's supplementary pay bill of a month (OM_SuplBillupdation), in PAY_tSuplBill, entered
''' and changed until the month is posted.
''' </summary>
Public Class clsDAL_SuplBillupdation
    Inherits clsDAL_BillBase

    Public Sub New()
        MyBase.New("PAY_tSuplBill")
    End Sub

    ''' <summary>
    ''' "-1" with DataSet XML whose first cell is "Y" when branch strBrID's pay of month strMonth of
    ''' strYear is posted to the accounts, else "N" (strEmpNo is not read: the posting is the branch's).
    ''' </summary>
    Public Function FnValidUpDate(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strBrID As String, ByVal strYear As String, ByVal strMonth As String) As String()
        Return FnPostedAnswer(strUnqID, strBrID, strYear, strMonth)
    End Function
End Class
End Namespace
