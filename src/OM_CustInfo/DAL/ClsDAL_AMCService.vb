Namespace DAL_CustInfo
''' <summary>
''' The service log of asset accounts under guarantee or contract (OM_AMCService) in
''' FAM_tAMCService, one entry after another: the complaint, the visit, the parts replaced and the
''' cost.
''' </summary>
Public Class ClsDAL_AMCService
    Inherits ClsDAL_AMCBase

    Public Sub New()
        MyBase.New("FAM_tAMCService", "AssetDesc, Qty, PriceForQty, TotalPrice, WarrantyExpDt, IsGurantee, ComplaintDate, VisitDate, PartsReplaced, DateOfReplacement, CostIncurred",
                   {{"Price", "PriceForQty"}, {"Value", "TotalPrice"}, {"warrantyDt", "WarrantyExpDt"}, {"ComplaintDt", "ComplaintDate"}, {"VisitDt", "VisitDate"}}, False)
    End Sub
End Class
End Namespace
