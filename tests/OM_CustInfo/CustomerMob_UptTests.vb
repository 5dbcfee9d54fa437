Imports Xunit

''' <summary>
''' OM_CustomerMob_Upt, the customer master's code under another name, through the start.
''' </summary>
Public Class CustomerMob_UptTests
    <Fact>
    Public Sub NewCustomerIsSavedApprovedAndFetched()
        ' The screen name and its own example file go to the shared Customers flow, so this screen
        ' passes through the same steps as the customer master.
        Call New Customers("OM_CustomerMob_Upt", "customermob_upt_new.xml").NewCustomerIsSavedApprovedAndFetched()
    End Sub

    <Fact>
    Public Sub ChangeToADuplicateIsRefused()
        Call New Customers("OM_CustomerMob_Upt", "customermob_upt_new.xml").ChangeToADuplicateIsRefused()
    End Sub

    <Fact>
    Public Sub CustomerWithoutAddressIsChangedAtOnceOrWaitsForApproval()
        ' A fresh Customers for this screen and the code "CU11" are handed unchanged to the shared
        ' CustomerWithoutAddress check.
        CustomerMasterTests.CustomerWithoutAddress(New Customers("OM_CustomerMob_Upt", "customermob_upt_new.xml"), "CU11")
    End Sub
End Class
