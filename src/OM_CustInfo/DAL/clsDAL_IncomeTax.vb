Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' An employee's income-tax deduction schedule (OM_IncomeTax, OM__ProfessionalTax), kept in
''' SAM_tEmpIncomeTax: the monthly deduction MonDed, the Balance still to deduct, the instalment
''' reached (CurrnInst) of TotInst, StDt to EndDt. Numbered TaxID and the sequence "TaxID".
''' </summary>
Public Class clsDAL_IncomeTax
    Inherits clsDAL_EmpDeduction

    Public Sub New()
        MyBase.New("SAM_tEmpIncomeTax", "TaxID", "TaxID", "TaxID")
    End Sub

    ''' <summary>
    ''' Stores the screen's schedule as new and waiting for approval; "0" for an unknown employee.
    ''' </summary>
    Public Function FngetIncomeTax(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strXML As String) As String()
        Return FnInsertNew(strUnqID, strEmpNo, strXML)
    End Function

    ''' <summary>
    ''' Keeps the screen's values as a change of schedule strTaxID waiting for approval.
    ''' </summary>
    Public Function FuncUpdIncomeTax(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strTaxID As String, ByVal strXML As String) As String()
        Return FnChange(strUnqID, strEmpNo, strTaxID, strXML)
    End Function

    ''' <summary>
    ''' "-1" with the approved schedule (TaxID, MonDed, Balance, StDt, EndDt, CurrnInst, TotInst), or
    ''' "0" when there is none or it waits for approval.
    ''' </summary>
    Public Function FnFetchIncomeTax(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strTaxID As String) As String()
        Return FnFetchApproved(strUnqID, strEmpNo, strTaxID)
    End Function
End Class
End Namespace
