Namespace CustInfo.BL
''' <summary>
''' Created by the multi-instrument and tax deduction screens and never called: a plain class.
''' </summary>
Public Class BL_MultiInstrumentIssuance
End Class
End Namespace
