Namespace BL_CustInfo
''' <summary>
''' The checks of the branch master screen (OM_BrMaster): those of the customer master, whose code the
''' screen copies (the screen sets only ScrXmlSchema and ScrXmlCaption).
''' </summary>
Public Class clsBL_BrMaster
    Inherits clsBL_CustomerMaster
End Class
End Namespace
