Namespace CUS.BL
''' <summary>
''' The checks of the image type screen on its ImgType. Each takes the screen XML and answers
''' "-1" with the request's ERRMSG when the operation may go on, "0" with that ERRMSG and the
''' check's message added when it may not.
''' </summary>
Public Class clsBL_Images
    Inherits clsBL_ApprvMaster

    ''' <summary>
    ''' The checks on the records of clsDAL_Images.
    ''' </summary>
    Public Sub New()
        MyBase.New(New WELNONO.CUS.DAL.clsDAL_Images)
    End Sub

    ''' <summary>
    ''' A new image type (FnChkInsKey).
    ''' </summary>
    Public Function FnChkInsImgType(ByVal strXML As String, ByVal strUnqID As String) As String()
        Return FnChkInsKey(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' Opening an image type to change or view it (FnChkModKey).
    ''' </summary>
    Public Function FnChkModImgType(ByVal strXML As String, ByVal strUnqID As String) As String()
        Return FnChkModKey(strUnqID, strXML)
    End Function

End Class
End Namespace
