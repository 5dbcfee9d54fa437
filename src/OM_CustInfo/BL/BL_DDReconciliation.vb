Namespace BL_CustInfo
''' <summary>
''' The draft reconciliation screen sets its schema and captions here and calls nothing: a plain class.
''' </summary>
Public Class BL_DDReconciliation
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String
End Class
End Namespace
