Namespace DAL_CustInfo
''' <summary>
''' The annual maintenance contracts of asset accounts (OM_AMCMaster) in FAM_tAMCMaster, one per
''' account.
''' </summary>
Public Class ClsDAL_AMCMaster
    Inherits ClsDAL_AMCBase

    Public Sub New()
        MyBase.New("FAM_tAMCMaster", ContractCols, ContractMap, True)
    End Sub

    ''' <summary>
    ''' The account's contract to view (FuncHO_sSelLoanView).
    ''' </summary>
    Public Function FuncHO_sSelLoan1(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Boolean) As String()
        Return FuncHO_sSelLoanView(strUnqID, strBrID, strPrdID, strAcctID, AllowOverride)
    End Function
End Class
End Namespace
