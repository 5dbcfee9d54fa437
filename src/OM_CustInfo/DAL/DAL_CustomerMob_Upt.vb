Namespace DAL_CustInfo
''' <summary>
''' The customer master's data access under the name OM_CustomerMob_Upt uses (its code is the
''' customer master's).
''' </summary>
Public Class DAL_CustomerMob_Upt
    Inherits clsDAL_CustomerMaster
End Class
End Namespace
