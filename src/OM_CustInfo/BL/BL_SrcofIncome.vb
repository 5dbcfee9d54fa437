Namespace BL_CustInfo
''' <summary>
''' The check of OM_SrcofIncome on the customer whose sources of income it saves (table CUS_tSrcofIncome).
''' </summary>
Public Class BL_SrcofIncome
    Inherits BL_CusGrid

    Public Sub New()
        MyBase.New("CUS_tSrcofIncome", "CUS_tCusMst", "CUS_tSrcofIncome")
    End Sub
End Class
End Namespace
