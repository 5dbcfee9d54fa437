Namespace CUS.DAL
''' <summary>
''' Image types in CUS_tImg, one per ImgType. Approve holds the record's state: "N" new
''' and waiting for approval, "M" a change waiting, "Y" approved. Each approved version is copied to
''' CUS_tImg_H. The save calls take the screen XML and answer "-1" for done, "0" for not,
''' with the reply's ERRMSG in (1).
''' </summary>
Public Class clsDAL_Images
    Inherits clsDAL_ApprvMaster

    ''' <summary>
    ''' The table CUS_tImg keyed by ImgType.
    ''' </summary>
    Public Sub New()
        MyBase.New("CUS_tImg", "ImgType", "ImgDescr")
    End Sub

    ''' <summary>
    ''' Stores a new image type (FnInsRecord).
    ''' </summary>
    Public Function FuncCUS_sInsImage(ByVal strUnqID As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
        Return FnInsRecord(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' Approves, rejects or changes an image type by the request's evOprtnTag (FnUpdRecord).
    ''' </summary>
    Public Function FuncCUS_sUpdImage(ByVal strUnqID As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
        Return FnUpdRecord(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' The stored fields of image type strKey (without the image type), for the modify screen.
    ''' </summary>
    Public Function FuncCUS_sSelImage(ByVal strUnqID As String, ByVal strKey As String) As String
        Return FnSelRecord(strUnqID, FieldCols, strKey)
    End Function

    ''' <summary>
    ''' The stored fields of image type strKey (without the image type) and who last changed
    ''' them, for the view screen.
    ''' </summary>
    Public Function FuncCUS_sSelImage_VW(ByVal strUnqID As String, ByVal strKey As String) As String
        Return FnSelRecord(strUnqID, FieldCols & ", LstModBy, LstModDt", strKey)
    End Function

    ''' <summary>
    ''' The approved version HDU_PK_ID = strPKID of the history (without the image type).
    ''' </summary>
    Public Function FuncCUS_sSelImage_H(ByVal strUnqID As String, ByVal strPKID As String) As String
        Return FnSelHistory(strUnqID, strPKID)
    End Function

End Class
End Namespace
