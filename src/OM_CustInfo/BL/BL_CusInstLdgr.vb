Namespace CUS.BL
''' <summary>
''' Created by the share and dividend ledger screens and never called: a plain class.
''' </summary>
Public Class BL_CusInstLdgr
End Class
End Namespace
