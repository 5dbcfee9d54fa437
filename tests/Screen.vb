Imports System.IO
Imports Microsoft.Data.Sqlite

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs screens as the start does, each test on a fresh database made from the shipped schema.
''' </summary>
Public Module Screen
    ''' <summary>
    ''' Points the setting at a new database file and lets the start create it.
    ''' </summary>
    Public Sub FreshDB()
        Environment.SetEnvironmentVariable("WELNONO_CNSTR", "Data Source=" & Path.Combine(Path.GetTempPath(), "welnono-test-" & Guid.NewGuid().ToString("N") & ".db") & ";Pooling=False")
        WELNONO.Program.FnCreateDB()
    End Sub

    ''' <summary>
    ''' The README example strFile with entity values and table fields changed: "evUsrId=CHECKER",
    ''' "Lon_tNachmandate/Debitamt=3000".
    ''' </summary>
    Public Function Request(ByVal strFile As String, ParamArray arrSet() As String) As String
        Dim xdDoc As New Xml.XmlDocument
        xdDoc.Load(Path.Combine(AppContext.BaseDirectory, "examples", strFile))
        For Each strSet As String In arrSet
            Dim arrPart() As String = strSet.Split("="c, 2)
            Dim xnNode As Xml.XmlNode = xdDoc.SelectSingleNode("//" & If(arrPart(0).Contains("/"), arrPart(0), "ENTITY/" & arrPart(0)))
            xnNode.InnerText = arrPart(1)
        Next
        Return xdDoc.OuterXml
    End Function

    ''' <summary>
    ''' Calls strMethod of a new strScreen through the start.
    ''' </summary>
    Public Function [Call](ByVal strScreen As String, ByVal strMethod As String, ByVal strXML As String, ParamArray arrArgs() As String) As Object
        Return WELNONO.Program.FnCallScreen(strScreen, strMethod, strXML, arrArgs)
    End Function

    ''' <summary>
    ''' The first value of a query on the test database.
    ''' </summary>
    Public Function Query(ByVal strSQL As String) As String
        Using objCon As New SqliteConnection(Environment.GetEnvironmentVariable("WELNONO_CNSTR"))
            objCon.Open()
            Using objCmd As SqliteCommand = objCon.CreateCommand()
                objCmd.CommandText = strSQL
                Return Convert.ToString(objCmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The message ids of a reply, in order, e.g. "V002 V002".
    ''' </summary>
    Public Function MessageIDs(ByVal strReply As String) As String
        Dim xdDoc As New Xml.XmlDocument
        xdDoc.LoadXml(strReply)
        Return String.Join(" ", xdDoc.SelectNodes("//ERRMSG/*/ID").Cast(Of Xml.XmlNode)().Select(Function(n) n.InnerText))
    End Function

    ''' <summary>
    ''' The text of the first element strPath of a reply.
    ''' </summary>
    Public Function Field(ByVal strReply As String, ByVal strPath As String) As String
        Dim xdDoc As New Xml.XmlDocument
        xdDoc.LoadXml(strReply)
        Return xdDoc.SelectSingleNode("//" & strPath).InnerText
    End Function
End Module
