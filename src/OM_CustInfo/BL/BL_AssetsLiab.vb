Namespace BL_CustInfo
''' <summary>
''' The check of OM_AssetsLiab on the customer whose assets and liabilities it saves (table CUS_tAssetLiableDetl).
''' </summary>
Public Class BL_AssetsLiab
    Inherits BL_CusGrid

    Public Sub New()
        MyBase.New("CUS_tAssetLiableDetl", "CUS_tAssetLiableDetl", "CUS_tAssetLiableDetl")
    End Sub
End Class
End Namespace
