''' <summary>
''' Counts down a given number of seconds on a progress bar that starts full. Each timer tick lowers
''' the bar by one and shows the remaining count in the title. The form closes and disposes itself
''' once zero is reached.
''' </summary>
Public Class frmCountDown
    Public Sub New(ByVal NumSeconds As Integer)
        InitializeComponent()
        ProgressBar1.Maximum = NumSeconds
        ProgressBar1.Value = NumSeconds
        Timer1.Enabled = True
        Timer1.Start()
    End Sub
    Public Property Title() As String
        Get
            Return Me.Text
        End Get
        Set(ByVal Value As String)
            Me.Text = Value
        End Set
    End Property
    Private Sub SecondDown() Handles Timer1.Tick
        If ProgressBar1.Value > 0 Then
            ProgressBar1.Value -= 1
            Me.Title = CStr(ProgressBar1.Value) + " seconds left"
            Me.Refresh()
        Else
            Me.Close()
            MyBase.Dispose()
        End If
    End Sub
End Class
