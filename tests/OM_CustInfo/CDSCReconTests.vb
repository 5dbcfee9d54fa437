Imports Xunit

''' <summary>
''' OM_CDSCRecon, the customer master's code under another name, through the start.
''' </summary>
Public Class CDSCReconTests
    <Fact>
    Public Sub NewCustomerIsSavedApprovedAndFetched()
        Call New Customers("OM_CDSCRecon", "cdscrecon_new.xml").NewCustomerIsSavedApprovedAndFetched()
    End Sub
End Class
