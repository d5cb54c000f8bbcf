''' <summary>
''' Shows a form whose title carries the application name, when one is set, and which can close
''' itself after a countdown. Assigning autoClose, with any value, starts the timer, notes the delay
''' in the title and adds a "Don't Close" button that stops the timer and hides itself. The first
''' tick closes the form only if the value assigned was True. Closing the form by any route disposes
''' the timer.
''' </summary>
Public Class frmShowText
    Inherits System.Windows.Forms.Form

    Private _autoClose As Boolean = False
    Private WithEvents _timer As New Timer With {.Enabled = False, .Interval = 8000}
    Public WriteOnly Property autoClose As Boolean
        Set(ByVal value As Boolean)
            _autoClose = value
            _timer.Enabled = True
            ' 8000 ms / 1000 puts "8" in the title, so the text has to be updated along with the
            ' Interval.
            Me.Text = Me.Text & " (closed in " & _timer.Interval / 1000 & " seconds..)"

            Me.btnStopTimer = New Button With {.Text = "Don't Close", .Size = New Size(New Point(100, 23)), .Location = New Point(0, 0), .Parent = Me}
            btnStopTimer.BringToFront()
            Me.Controls.Add(btnStopTimer)

        End Set
    End Property
    Public Sub New(ByRef formTitle As String) ' constructeur
        InitializeComponent()
        If GlobalVariables.ExecutionVariables.Application_Name IsNot Nothing Then
            Me.Text = GlobalVariables.ExecutionVariables.Application_Name & " // " & formTitle
        Else
            Me.Text = formTitle
        End If
    End Sub

    ' A form closed before the countdown ends releases its timer.
    Private Sub releaseTimer() Handles Me.FormClosed
        _timer.Dispose()
    End Sub

    Private Sub closeForm() Handles _timer.Tick
        If _autoClose = True Then
            Me.Close()
        End If
    End Sub

    Private WithEvents btnStopTimer As Button
    Private Sub stopTimer() Handles btnStopTimer.Click
        _timer.Enabled = False
        btnStopTimer.Visible = False
    End Sub

End Class
