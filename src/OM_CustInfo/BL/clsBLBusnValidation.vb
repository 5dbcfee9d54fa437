''' <summary>
''' Created by the ledger and instrument screens and never called: a plain class.
''' </summary>
Public Class clsBLBusnValidation
End Class
