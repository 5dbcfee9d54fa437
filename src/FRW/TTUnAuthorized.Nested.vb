Namespace Global.WELNONOFRW.FRW.TTUnAuthorized
''' <summary>
''' The approval queue under the name TTUnAuthorized.TTUnAuthorized, which the screens that import
''' both WELNONOFRW.FRW and WELNONOFRW.FRW.TTUnAuthorized write (VB reads the first part as the
''' class there).
''' </summary>
Partial Public Class TTUnAuthorized
    Public Class TTUnAuthorized
        Inherits Global.WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    End Class
End Class
End Namespace
