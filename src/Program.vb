Imports System.IO
Imports System.Reflection
Imports Microsoft.Data.Sqlite
Imports TTDataAccess.FRW.TTDataAccess

''' <summary>
''' The front end's part, from the command line:
''' WELNONO ScreenClass Method request.xml [the method's other arguments, in order]
''' creates the screen class, calls the method with the request XML where it takes screen XML,
''' and prints the status and the reply.
''' </summary>
Public Module Program
    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: WELNONO ScreenClass Method request.xml [other arguments]")
            Return 2
        End If
        FnCreateDB()
        Dim objReply As Object
        Try
            objReply = FnCallScreen(args(0), args(1), File.ReadAllText(args(2)), args.Skip(3).ToArray())
        Catch ex As MissingMethodException
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        If TypeOf objReply Is String() Then
            Console.WriteLine("STATUS: " & DirectCast(objReply, String())(0))
            Console.WriteLine(DirectCast(objReply, String())(1))
        Else
            Console.WriteLine(objReply)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Applies Schema.sql to the database of CBS_Config's setting when the database is new.
    ''' </summary>
    Public Sub FnCreateDB()
        Dim strConn As String = New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr()
        If File.Exists(New SqliteConnectionStringBuilder(strConn).DataSource) Then Return
        Dim objTxn As New DAComCon
        objTxn.FuncCreateConnection("SCHEMA", strConn)
        Try
            objTxn.FuncExecNonQuery("SCHEMA", File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Schema.sql")))
        Finally
            objTxn.FuncCloseConnection("SCHEMA")
        End Try
    End Sub

    ''' <summary>
    ''' Calls strMethod of a new screen strScreen (its class name, without namespace): parameters
    ''' whose name holds "xml" get strXML, the others take arrArgs in order, or their defaults. A
    ''' method the screen does not have throws MissingMethodException.
    ''' </summary>
    Public Function FnCallScreen(ByVal strScreen As String, ByVal strMethod As String, ByVal strXML As String, ByVal arrArgs() As String) As Object
        Dim tyScreen As Type = GetType(Program).Assembly.GetTypes().First(Function(t) String.Equals(t.Name, strScreen, StringComparison.OrdinalIgnoreCase))
        Dim miCall As MethodInfo = tyScreen.GetMethod(strMethod, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
        If miCall Is Nothing Then Throw New MissingMethodException("The screen " & tyScreen.Name & " has no method " & strMethod & ".")
        Dim lstArg As New List(Of Object)
        Dim intNext As Integer = 0
        For Each piArg As ParameterInfo In miCall.GetParameters()
            If piArg.Name.IndexOf("xml", StringComparison.OrdinalIgnoreCase) >= 0 Then
                lstArg.Add(strXML)
            ElseIf intNext < arrArgs.Length Then
                lstArg.Add(Convert.ChangeType(arrArgs(intNext), piArg.ParameterType, Globalization.CultureInfo.InvariantCulture))
                intNext += 1
            Else
                lstArg.Add(If(piArg.HasDefaultValue, piArg.DefaultValue, Nothing))
            End If
        Next
        Return miCall.Invoke(Activator.CreateInstance(tyScreen), lstArg.ToArray())
    End Function
End Module
