Namespace CUS.BL
''' <summary>
''' The checks of the preferred investment screen on its short description (InvShrtDescr), as
''' clsBl_CUSMaster makes them. Each answers "-1" when the record may go on, or "0" with an ERRMSG
''' holding the message.
''' </summary>
Public Class clsBl_PrefInvestments
    Inherits clsBl_CUSMaster

    Public Sub New()
        MyBase.New("CUS_tPrefInvestments", "InvShrtDescr")
    End Sub

    ''' <summary>
    ''' A new record: "0" with P009 when one with the short description waits for approval, with
    ''' V023 when one is approved.
    ''' </summary>
    Public Function FnChkInsIShrtDescr(ByVal strXML As String, ByVal strUnqID As String) As String()
        Return FnChkNewCode(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' An existing record: "0" with V025 when there is none with the short description.
    ''' </summary>
    Public Function FnChkModShrtDescr(ByVal strXML As String, ByVal strUnqID As String) As String()
        Return FnChkStoredCode(strUnqID, strXML)
    End Function
End Class
End Namespace
