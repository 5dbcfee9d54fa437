Namespace DAL_CustInfo
''' <summary>
''' The customer master's data access under the name OM_CDSCRecon uses (its code is the customer
''' master's).
''' </summary>
Public Class DAL_CDSCRecon
    Inherits clsDAL_CustomerMaster
End Class
End Namespace
