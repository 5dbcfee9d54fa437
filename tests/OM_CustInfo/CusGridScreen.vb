Imports Xunit

''' <summary>
''' What the tests of a customer's grid screens share: the customer of their examples and the main job.
''' </summary>
Friend Module CusGridScreen
    ''' <summary>
    ''' Customer 01/1 of the customer master, whom the examples name (the customer master's example saves it).
    ''' </summary>
    Public Sub AddCustomer()
        Query("INSERT INTO CUS_tCusMst (BrID, CusID, MemLName) VALUES ('01', '1', 'Asha Rao')")
    End Sub

    ''' <summary>
    ''' Saves the example strFile of strScreen (MAKER; P006), approves it (CHECKER) and answers the grid
    ''' strGrid that the M fetch then shows.
    ''' </summary>
    Public Function SaveApproveFetch(ByVal strScreen As String, ByVal strFile As String, ByVal strGrid As String) As String
        Dim arrRes() As String = [Call](strScreen, "FnSetToDB", Request(strFile), "false")
        Assert.Equal("-1|P006", arrRes(0) & "|" & MessageIDs(arrRes(1)))
        arrRes = [Call](strScreen, "FnSetToDB", Request(strFile, "evOprtnTag=A", "evUsrId=CHECKER"), "false")
        Assert.Equal("P003", MessageIDs(arrRes(1)))
        arrRes = [Call](strScreen, "FnFetchFrmDB", Request(strFile, "evOprtnTag=M", strGrid & "="))
        Assert.Equal("-1", arrRes(0))
        Return Field(arrRes(1), strGrid)
    End Function
End Module
