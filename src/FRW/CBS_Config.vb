Namespace Global.WELNONOFRW.FRW.CBS_Config
''' <summary>
''' Where the database is: the setting WELNONO_CNSTR (an environment variable holding a SQLite
''' connection string), else the file welnono.db in the working folder.
''' </summary>
Public Class CBS_Config
    Public Const DefaultCnStr As String = "Data Source=welnono.db"

    Public Function GetCnStr() As String
        Dim strCn As String = Environment.GetEnvironmentVariable("WELNONO_CNSTR")
        Return If(String.IsNullOrEmpty(strCn), DefaultCnStr, strCn)
    End Function
End Class
End Namespace
