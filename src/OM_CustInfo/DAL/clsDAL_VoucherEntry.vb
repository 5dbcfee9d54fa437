Namespace FAS
''' <summary>
''' Created by the ledger and instrument screens and never called: a plain class.
''' </summary>
Public Class clsDAL_VoucherEntry
End Class
End Namespace
