Namespace BL_CustInfo
''' <summary>
''' The checks of the older asset purchase screen OM_Purchase_1: those of ClsBL_Purchase.
''' </summary>
Public Class ClsBL_Purchase_1
    Inherits ClsBL_Purchase
End Class
End Namespace
