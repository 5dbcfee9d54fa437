Imports Xunit

''' <summary>
''' OM_CDSCRecon, the customer master's code under another name, through the start.
''' </summary>
Public Class CDSCReconTests
    <Fact>
    Public Sub NewCustomerIsSavedApprovedAndFetched()
        Call New Customers("OM_CDSCRecon", "cdscrecon_new.xml").NewCustomerIsSavedApprovedAndFetched()
    End Sub

    <Fact>
    Public Sub ChangeToADuplicateIsRefused()
        Call New Customers("OM_CDSCRecon", "cdscrecon_new.xml").ChangeToADuplicateIsRefused()
    End Sub

    <Fact>
    Public Sub CustomerWithoutAddressIsChangedAtOnceOrWaitsForApproval()
        CustomerMasterTests.CustomerWithoutAddress(New Customers("OM_CDSCRecon", "cdscrecon_new.xml"), "CU12")
    End Sub
End Class
