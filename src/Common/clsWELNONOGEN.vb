Namespace WELNONOGEN
''' <summary>
''' Reads and changes the entity values that clsXMLMessage keeps in Coln: Coln(0) holds the names
''' in order, Coln(1) the values keyed by name (a Collection's keys ignore case).
''' </summary>
Public Class clsWELNONOGEN
    ''' <summary>
    ''' The value of entity strName, or "" when the screen XML has none.
    ''' </summary>
    Public Function FnRtnEntColValue(ByVal Coln() As Collection, ByVal strName As String) As String
        If Coln Is Nothing OrElse Not Coln(1).Contains(strName) Then Return ""
        Return Coln(1)(strName)
    End Function

    ''' <summary>
    ''' Sets entity strName to strValue, adding it when the screen XML has none.
    ''' </summary>
    Public Function FnChngEntColValues(ByRef Coln() As Collection, ByVal strName As String, ByVal strValue As String) As Boolean
        If Coln Is Nothing Then Coln = {New Collection, New Collection}
        If Coln(1).Contains(strName) Then
            Dim i As Integer = 1
            While Not String.Equals(Coln(0)(i), strName, StringComparison.OrdinalIgnoreCase)
                i += 1
            End While
            Coln(1).Remove(i)
            If i > Coln(1).Count Then Coln(1).Add(strValue, strName) Else Coln(1).Add(strValue, strName, Before:=i)
        Else
            Coln(0).Add(strName)
            Coln(1).Add(strValue, strName)
        End If
        Return True
    End Function
End Class
End Namespace
