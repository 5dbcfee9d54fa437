Namespace CUS.BL
''' <summary>
''' The checks of the constituent screen on its code (ConsCode), as clsBl_CUSMaster makes them.
''' Each answers "-1" when the record may go on, or "0" with an ERRMSG holding the message.
''' </summary>
Public Class clsBl_Constituent
    Inherits clsBl_CUSMaster

    Public Sub New()
        MyBase.New("CUS_tConstituent", "ConsCode")
    End Sub

    ''' <summary>
    ''' A new record: "0" with P009 when one with the code waits for approval, with V023 when one
    ''' is approved.
    ''' </summary>
    Public Function FnChkConsCode(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnChkNewCode(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' An existing record: "0" with V025 when there is none with the code.
    ''' </summary>
    Public Function FnChkModConsCode(ByVal strUnqID As String, ByVal strXML As String) As String()
        Return FnChkStoredCode(strUnqID, strXML)
    End Function
End Class
End Namespace
