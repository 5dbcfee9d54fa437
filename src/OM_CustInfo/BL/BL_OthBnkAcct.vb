Namespace BL_CustInfo
''' <summary>
''' The check of OM_OthBnkAcct on the customer whose accounts at other banks it saves (table CUS_tOthBnkAcct).
''' </summary>
Public Class BL_OthBnkAcct
    Inherits BL_CusGrid

    Public Sub New()
        MyBase.New("CUS_tOthBnkAcct", "CUS_tCusMst", "CUS_tOthBnkAcct")
    End Sub
End Class
End Namespace
