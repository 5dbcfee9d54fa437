Namespace CUS.DAL
''' <summary>
''' Preferred investments in CUS_tPrefInvestments, one per short description (InvShrtDescr), kept
''' as clsDAL_CUSMaster keeps a master: "N" waiting, "M" approved with a change waiting, "Y"
''' approved, replaced versions in CUS_tPrefInvestments_H under their HistID.
''' </summary>
Public Class clsDAL_PrefInvestments
    Inherits clsDAL_CUSMaster
    Private _ScrXmlSchema As String

    Public Sub New()
        MyBase.New("CUS_tPrefInvestments", "InvShrtDescr", "InvDescr")
    End Sub

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores a new record (FnInsRec); "0" with V012 when the short description is taken.
    ''' </summary>
    Public Function FuncCUS_sInsPrefInvest(ByVal strUnqID As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
        Return FnInsRec(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' Acts on the stored record as the screen's operation (evOprtnTag) asks (FnUpdRec).
    ''' </summary>
    Public Function FuncCUS_sUpdPrefInvest(ByVal strUnqID As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
        Return FnUpdRec(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' The stored record: InvDescr and the status columns; "" when there is none.
    ''' </summary>
    Public Function FuncCUS_sSelPrefInvest(ByVal strUnqID As String, ByVal strCode As String) As String
        Return FnSelRec(strUnqID, strCode)
    End Function

    ''' <summary>
    ''' The record as approved (not one that was never approved); "" when there is none.
    ''' </summary>
    Public Function FuncCUS_sSelPrefInvest_vw(ByVal strUnqID As String, ByVal strCode As String) As String
        Return FnSelApprvd(strUnqID, strCode)
    End Function

    ''' <summary>
    ''' The replaced version HistID = strPKID; "" when there is none.
    ''' </summary>
    Public Function FuncCUS_sSelPrefInvest_H(ByVal strUnqID As String, ByVal strPKID As String) As String
        Return FnSelHist(strUnqID, strPKID)
    End Function
End Class
End Namespace
