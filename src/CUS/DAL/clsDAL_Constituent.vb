Namespace CUS.DAL
''' <summary>
''' Constituents in CUS_tConstituent, one per code (ConsCode), kept as clsDAL_CUSMaster keeps a
''' master: "N" waiting, "M" approved with a change waiting, "Y" approved, replaced versions in
''' CUS_tConstituent_H under their HistID.
''' </summary>
Public Class clsDAL_Constituent
    Inherits clsDAL_CUSMaster

    Public Sub New()
        MyBase.New("CUS_tConstituent", "ConsCode", "ConsName, SeqOrder")
    End Sub

    ''' <summary>
    ''' Stores a new record (FnInsRec); "0" with V012 when the code is taken.
    ''' </summary>
    Public Function FuncCUS_sInsConstituent(ByVal strUnqID As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
        Return FnInsRec(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' Acts on the stored record as the screen's operation (evOprtnTag) asks (FnUpdRec).
    ''' </summary>
    Public Function FuncCUS_sUpdConstituent(ByVal strUnqID As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
        Return FnUpdRec(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' The stored record: ConsName, SeqOrder and the status columns; "" when there is none.
    ''' </summary>
    Public Function FuncCUS_sSelConstituent(ByVal strUnqID As String, ByVal strCode As String) As String
        Return FnSelRec(strUnqID, strCode)
    End Function

    ''' <summary>
    ''' The record as approved (not one that was never approved); "" when there is none.
    ''' </summary>
    Public Function FuncCUS_sSelConstituent_Vw(ByVal strUnqID As String, ByVal strCode As String) As String
        Return FnSelApprvd(strUnqID, strCode)
    End Function

    ''' <summary>
    ''' The replaced version HistID = strPKID; "" when there is none.
    ''' </summary>
    Public Function FuncCUS_sSelConstituent_H(ByVal strUnqID As String, ByVal strPKID As String) As String
        Return FnSelHist(strUnqID, strPKID)
    End Function
End Class
End Namespace
