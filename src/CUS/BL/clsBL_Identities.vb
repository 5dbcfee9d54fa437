Namespace CUS.BL
''' <summary>
''' The checks of the identity type screen on its ShrtDescr. Each takes the screen XML and answers
''' "-1" with the request's ERRMSG when the operation may go on, "0" with that ERRMSG and the
''' check's message added when it may not.
''' </summary>
Public Class clsBL_Identities
    Inherits clsBL_ApprvMaster

    ''' <summary>
    ''' The checks on the records of clsDAL_Identities.
    ''' </summary>
    Public Sub New()
        MyBase.New(New WELNONO.CUS.DAL.clsDAL_Identities)
    End Sub

    ''' <summary>
    ''' A new identity type (FnChkInsKey).
    ''' </summary>
    Public Function FnChkInsShrtDescr(ByVal strXML As String, ByVal strUnqID As String) As String()
        Return FnChkInsKey(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' Opening an identity type to change or view it (FnChkModKey).
    ''' </summary>
    Public Function FnChkModShrtDescr(ByVal strXML As String, ByVal strUnqID As String) As String()
        Return FnChkModKey(strUnqID, strXML)
    End Function

End Class
End Namespace
