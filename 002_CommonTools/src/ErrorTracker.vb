Imports System
Public Class ErrorTracker

    ''' <summary>
    ''' Public list of strings, created empty for each instance.
    ''' </summary>
    Public mObjects As List(Of String) = New List(Of String)

End Class
