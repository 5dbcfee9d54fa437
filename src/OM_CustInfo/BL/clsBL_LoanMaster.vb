Namespace BL_CustInfo
''' <summary>
''' The business class of the employee loan screens (OM_HouseLoan, OM_LoanMaster): they set only the
''' screen schema and captions, which it keeps as the customer master's business class does.
''' </summary>
Public Class clsBL_LoanMaster
    Inherits clsBL_CustomerMaster
End Class
End Namespace
