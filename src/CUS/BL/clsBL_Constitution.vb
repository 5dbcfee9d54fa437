Namespace CUS.BL
''' <summary>
''' The checks of the constitution screen on its CONSTCODE. Each takes the screen XML and answers
''' "-1" with the request's ERRMSG when the operation may go on, "0" with that ERRMSG and the
''' check's message added when it may not.
''' </summary>
Public Class clsBL_Constitution
    Inherits clsBL_ApprvMaster

    ''' <summary>
    ''' The checks on the records of clsDAL_Constitution.
    ''' </summary>
    Public Sub New()
        MyBase.New(New WELNONO.CUS.DAL.clsDAL_Constitution)
    End Sub

    ''' <summary>
    ''' A new constitution (FnChkInsKey).
    ''' </summary>
    Public Function FnChkInsConsCode(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnChkInsKey(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' Opening a constitution to change or view it (FnChkModKey).
    ''' </summary>
    Public Function FnChkModConsCode(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnChkModKey(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' Deleting a constitution: only an approved one with nothing waiting; V025 when the code does
    ''' not exist, V017 while anything of it waits for approval.
    ''' </summary>
    Public Function FnChkDelConsCode(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnCheck(strUnqID, strXML, Function(s) If(s = "", "V025", If(s = "Y", "", "V017")))
    End Function

End Class
End Namespace
