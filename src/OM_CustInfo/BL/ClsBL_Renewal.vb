Namespace BL_CustInfo
''' <summary>
''' The key checks of the renewal screen, on the renewal of the account BrId, PrdID, AccountID of
''' the screen's FAM_tRenewal, kept in FAM_tRenewal: FnKeyvaldtn refuses an empty key field
''' (V002), FnChkExists an account without a renewal (P019).
''' </summary>
Public Class ClsBL_Renewal
    Inherits ClsBL_DividendReceivedEntry

    Public Sub New()
        MyBase.New({{"FAM_tRenewal", "BrId,PrdID,AccountID", "FAM_tRenewal"}})
    End Sub
End Class
End Namespace
