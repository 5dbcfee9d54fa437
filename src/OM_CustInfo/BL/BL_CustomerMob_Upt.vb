Namespace BL_CustInfo
''' <summary>
''' The customer master's checks under the name OM_CustomerMob_Upt uses (its code is the customer
''' master's).
''' </summary>
Public Class BL_CustomerMob_Upt
    Inherits clsBL_CustomerMaster
End Class
End Namespace
