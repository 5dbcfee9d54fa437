Namespace BL_CustInfo
''' <summary>
''' The customer master's checks under the name OM_CDSCRecon uses (its code is the customer
''' master's).
''' </summary>
Public Class BL_CDSCRecon
    Inherits clsBL_CustomerMaster
End Class
End Namespace
