Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The asset purchase screens (OM_Purchase, and OM_Purchase_1 through ClsDAL_Purchase_1): new asset
''' accounts in the purchase store, found by their own branch. Each save member takes the screen's
''' fields one by one after its named arguments (arrFields), in the order OM_Purchase passes them
''' (after the account: 48 for a new account, 43 for a change, 33 for approval and rejection) or
''' OM_Purchase_1 (35, 31, 21, 21); the values are those of the screen XML they carry.
''' </summary>
Public Class clsDAL_Purchase
    Inherits clsDAL_PurchaseStore

    Public Sub New()
        MyBase.New("BrID")
    End Sub

    ''' <summary>
    ''' Stores a new purchase waiting for approval and takes its number: "-1" with P006; "0" with
    ''' V023 when the branch has the account already.
    ''' </summary>
    Public Function FuncFAM_sConPurchase(ByVal strUnqID As String, ByVal strBrID As String, ByVal strXML As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal ParamArray arrFields() As Object) As String()
        Return FnNewAccount(strUnqID, strXML, strBrID, strPrdID, strAcctID)
    End Function

    ''' <summary>
    ''' A change (the screen XML is the last field but one): "1" when it is made, "-1" when the
    ''' account is not stored (the screens read "-1" as failed).
    ''' </summary>
    Public Function FuncFAM_sMODUPDPurchase(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal ParamArray arrFields() As Object) As String()
        Return DAComCon.FuncResult(If(FnChange(strUnqID, arrFields(arrFields.Length - 2), strBrID, strPrdID, strAcctID), "1", "-1"))
    End Function

    ''' <summary>
    ''' Approves the new purchase or the change that waits: "-1", or "0" when nothing waits.
    ''' </summary>
    Public Function FuncFAM_sPurchaseAPP(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal ParamArray arrFields() As Object) As String()
        Return DAComCon.FuncResult(If(FnApproveAccount(strUnqID, strXML, strBrID, strPrdID, strAcctID) Is Nothing, "0", "-1"))
    End Function

    ''' <summary>
    ''' Rejects what waits (a new purchase is dropped, a change left unmade): "-1", or "0" when
    ''' nothing waits.
    ''' </summary>
    Public Function FuncFAM_sPurchaseAPP1(ByVal strUnqID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal ParamArray arrFields() As Object) As String()
        Return DAComCon.FuncResult(If(FnRejectAccount(strUnqID, strBrID, strPrdID, strAcctID), "-1", "0"))
    End Function
End Class
End Namespace
