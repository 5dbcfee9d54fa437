Namespace BL_CustInfo
''' <summary>
''' The business object of the three AMC screens (OM_AMCMaster, OM_AMCRENEWAL, OM_AMCService),
''' which hand it their XML schema and captions before a fetch or a change.
''' </summary>
Public Class clsBL_AMCSERVIVE
    ''' <summary>
    ''' The screen's XML schema, as the screen sets it.
    ''' </summary>
    Public Property ScrXmlSchema As String

    ''' <summary>
    ''' The captions of the screen's fields, as the screen sets them.
    ''' </summary>
    Public Property ScrXmlCaption As String
End Class
End Namespace
