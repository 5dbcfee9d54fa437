Namespace DAL_Reports
''' <summary>
''' The business-validation data class that OM_EmpLeave creates without calling it (as do the ledger
''' screens OM_CUSInstLdgr and OM_DivPayLdgr, which reach it, like OM_EmpLeave, through their Imports of
''' WELNONO.DAL_Reports). The ledger issue adds the members those screens call, in place.
''' </summary>
Public Class clsDALBusnValidation
End Class
End Namespace
