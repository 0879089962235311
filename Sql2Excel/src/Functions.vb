' Exposes a COM-visible class whose single method always returns a constant integer.
Imports System.Runtime.InteropServices
Namespace Sql2Excel
<ComVisible(True)> _
Public Class Functions
    Public Function GetNumber() As Integer
        Return 42
    End Function
End Class
End Namespace
