''' <summary>
''' The year-end routine. The loan screens create it and call none of its members yet.
''' </summary>
Public Class clsYrEndRoutine
End Class
