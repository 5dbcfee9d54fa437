''' <summary>
''' One job of a screen of src/OM_CustInfo through the start, on the README's example request.
''' </summary>
Public Module ScreenJob
    ''' <summary>
    ''' Calls strMethod of strScreen with example strFile, its evOprtnTag set to strTag and the
    ''' changes arrSet (as Screen.Request takes them); a save passes AllowOverride "false".
    ''' </summary>
    Public Function Job(ByVal strScreen As String, ByVal strFile As String, ByVal strMethod As String, ByVal strTag As String, ByVal arrSet() As String) As String()
        Dim strXML As String = Request(strFile, {"evOprtnTag=" & strTag}.Concat(arrSet).ToArray())
        Return If(strMethod = "FnSetToDB", [Call](strScreen, strMethod, strXML, "false"), [Call](strScreen, strMethod, strXML))
    End Function

    ''' <summary>
    ''' The status and message text of a fetch of strScreen with example strFile and the changes arrSet.
    ''' </summary>
    Public Function Refusal(ByVal strScreen As String, ByVal strFile As String, ParamArray arrSet() As String) As String
        Dim arrRes() As String = [Call](strScreen, "FnFetchFrmDB", Request(strFile, arrSet))
        Return arrRes(0) & "|" & Field(arrRes(1), "ERRMSG//MSGVALUE")
    End Function

    ''' <summary>
    ''' Saves a request of screen strScr and approves it under its queue entry.
    ''' </summary>
    Public Sub Approved(ByVal strScr As String, ByVal strFile As String, ParamArray arrSet() As String)
        [Call](strScr, "FnSetToDB", Request(strFile, arrSet), "false")
        [Call](strScr, "FnSetToDB", Request(strFile, arrSet.Concat({"evOprtnTag=A", "evUsrId=CHECKER", "TBLCONTROLDEF/HDU_PK_ID=" & Query("SELECT MAX(HDU_PK_ID) FROM TT_tUnAuth")}).ToArray()), "false")
    End Sub
End Module
