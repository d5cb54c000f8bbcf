''' <summary>
''' One value of a series at its time, as the charts bind them and as series are built from.
''' </summary>
Public Class Point
    Public Property Time As Date
    Public Property Value As Single

    Public Sub New(ByVal Time As Date, ByVal Value As Single)
        Me.Time = Time
        Me.Value = Value
    End Sub
End Class
