''' <summary>
''' Steps that several loan screen tests take, through the start.
''' </summary>
Public Module LoanSteps
    ''' <summary>
    ''' Saves the example of strScreen in branch 01 and again, with arrSet02, in a new branch 02; then
    ''' answers the reply of opening it (M) in branch 02. strTable is the screen's table.
    ''' </summary>
    Public Function OpenedInBranch02(ByVal strScreen As String, ByVal strFile As String, ByVal strTable As String, ParamArray arrSet02() As String) As String
        Query("INSERT INTO SAM_tBrMst (BrID, BrName) VALUES ('02', 'Mysuru')")
        [Call](strScreen, "FnSetToDB", Request(strFile), "false")
        [Call](strScreen, "FnSetToDB", Request(strFile, {"evBrId=02", strTable & "/BrID=02"}.Concat(arrSet02).ToArray()), "false")
        Return [Call](strScreen, "FnFetchFrmDB", Request(strFile, "evOprtnTag=M", "evBrId=02", strTable & "/BrID=02"))(1)
    End Function

    ''' <summary>
    ''' Saves the example of strScreen (number 1), rejects it and saves it again, which the screen
    ''' renumbers to 2 (P010); then approves number 2 (strNumber, the table/column of the number).
    ''' Answers the messages of the second save and of the approval.
    ''' </summary>
    Public Function RenumberedAndApproved(ByVal strScreen As String, ByVal strFile As String, ByVal strNumber As String) As String
        [Call](strScreen, "FnSetToDB", Request(strFile), "false")
        [Call](strScreen, "FnSetToDB", Request(strFile, "evOprtnTag=R", "evUsrId=CHECKER"), "false")
        Dim strSaved As String = MessageIDs([Call](strScreen, "FnSetToDB", Request(strFile, "evDateTime=20261215100000"), "false")(1))
        Return strSaved & " | " & MessageIDs([Call](strScreen, "FnSetToDB", Request(strFile, "evOprtnTag=A", "evUsrId=CHECKER", strNumber & "=2"), "false")(1))
    End Function
End Module
