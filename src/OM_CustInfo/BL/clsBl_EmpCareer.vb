Namespace BL_CustInfo
''' <summary>
''' The checks of the employee career screen (OM_EmpCareer): those of the customer master, whose code the
''' screen copies (the screen sets only ScrXmlSchema and ScrXmlCaption).
''' </summary>
Public Class clsBl_EmpCareer
    Inherits clsBL_CustomerMaster
End Class
End Namespace
