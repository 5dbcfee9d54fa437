Namespace Global.WELNONOFRW.FRW.CBS_Config
''' <summary>
''' The setting under the name CBS_Config.CBS_Config, which the screens that import both
''' WELNONOFRW.FRW and WELNONOFRW.FRW.CBS_Config write (VB reads the first part as the class there).
''' </summary>
Partial Public Class CBS_Config
    Public Class CBS_Config
        Inherits Global.WELNONOFRW.FRW.CBS_Config.CBS_Config
    End Class
End Class
End Namespace
