Namespace CUS.DAL
''' <summary>
''' Identity types in CUS_tIdentities, one per ShrtDescr. Approve holds the record's state: "N" new
''' and waiting for approval, "M" a change waiting, "Y" approved. Each approved version is copied to
''' CUS_tIdentities_H. The save calls take the screen XML and answer "-1" for done, "0" for not,
''' with the reply's ERRMSG in (1).
''' </summary>
Public Class clsDAL_Identities
    Inherits clsDAL_ApprvMaster

    ''' <summary>
    ''' The table CUS_tIdentities keyed by ShrtDescr.
    ''' </summary>
    Public Sub New()
        MyBase.New("CUS_tIdentities", "ShrtDescr", "Descr")
    End Sub

    ''' <summary>
    ''' Stores a new identity type (FnInsRecord).
    ''' </summary>
    Public Function FuncCUS_sInsIdentities(ByVal strUnqID As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
        Return FnInsRecord(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' Approves, rejects or changes an identity type by the request's evOprtnTag (FnUpdRecord).
    ''' </summary>
    Public Function FuncCUS_sUpdIdentities(ByVal strUnqID As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
        Return FnUpdRecord(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' The stored fields of identity type strKey (without the short description), for the modify screen.
    ''' </summary>
    Public Function FuncCUS_sSelIdentities(ByVal strUnqID As String, ByVal strKey As String) As String
        Return FnSelRecord(strUnqID, FieldCols, strKey)
    End Function

    ''' <summary>
    ''' The stored fields of identity type strKey (without the short description) and who last
    ''' changed them, for the view screen.
    ''' </summary>
    Public Function FuncCUS_sSelIdentities_VW(ByVal strUnqID As String, ByVal strKey As String) As String
        Return FnSelRecord(strUnqID, FieldCols & ", LstModBy, LstModDt", strKey)
    End Function

    ''' <summary>
    ''' The approved version HDU_PK_ID = strPKID of the history (without the short description).
    ''' </summary>
    Public Function FuncCUS_sSelIdentities_H(ByVal strUnqID As String, ByVal strPKID As String) As String
        Return FnSelHistory(strUnqID, strPKID)
    End Function

End Class
End Namespace
