Namespace BL_CustInfo
''' <summary>
''' The business layer of the pay bill screens (OM_Billupdation, OM_SuplBillupdation): they set only its
''' screen schema and captions (clsBL_CustomerMaster's).
''' </summary>
Public Class clsBL_Billupdation
    Inherits clsBL_CustomerMaster
End Class
End Namespace
