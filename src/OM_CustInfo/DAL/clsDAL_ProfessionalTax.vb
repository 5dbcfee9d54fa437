Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' An employee's professional-tax schedule (OM_ProfessionalTax), kept in SAM_tEmpProfTax: TaxAmount
''' for FromDt to ToDt, paid by PayMode in NoOfInstal instalments of InstalAmount. Numbered ProfTaxID
''' ("ProfID" and the sequence "ProfID").
''' </summary>
Public Class clsDAL_ProfessionalTax
    Inherits clsDAL_EmpDeduction

    Public Sub New()
        MyBase.New("SAM_tEmpProfTax", "ProfTaxID", "ProfID", "ProfID")
    End Sub

    ''' <summary>
    ''' Stores the screen's schedule as new and waiting for approval; "0" for an unknown employee.
    ''' </summary>
    Public Function FnInsProfTax(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strXML As String) As String()
        Return FnInsertNew(strUnqID, strEmpNo, strXML)
    End Function

    ''' <summary>
    ''' Keeps the screen's values as a change of schedule strProfTaxID waiting for approval.
    ''' </summary>
    Public Function FuncUpdProfTax(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strProfTaxID As String, ByVal strXML As String) As String()
        Return FnChange(strUnqID, strEmpNo, strProfTaxID, strXML)
    End Function

    ''' <summary>
    ''' "-1" with the approved schedule (BranchID, ProfTaxID, FromDt, ToDt, TaxAmount, PayMode,
    ''' NoOfInstal, InstalAmount), or "0" when there is none or it waits for approval.
    ''' </summary>
    Public Function FnFetchprofTax(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strProfTaxID As String) As String()
        Return FnFetchApproved(strUnqID, strEmpNo, strProfTaxID)
    End Function
End Class
End Namespace
