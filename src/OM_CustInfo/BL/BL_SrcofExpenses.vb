Namespace BL_CustInfo
''' <summary>
''' The check of OM_SrcofExpenses on the customer whose regular expenses it saves (table CUS_tExpenses).
''' </summary>
Public Class BL_SrcofExpenses
    Inherits BL_CusGrid

    Public Sub New()
        MyBase.New("CUS_tExpenses", "CUS_tCusMst", "CUS_tExpenses")
    End Sub
End Class
End Namespace
