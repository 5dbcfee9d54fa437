Namespace BL_CustInfo
''' <summary>
''' The business class of the vehicle insurance screen (OM_FAMVechinsur), beside the fixed asset
''' classes. The screen creates it and calls none of its members.
''' </summary>
Public Class BL_FAMVechinsur
End Class
End Namespace
