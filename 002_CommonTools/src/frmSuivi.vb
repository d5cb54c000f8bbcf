''' <summary>
''' Progress window of the long operations: a title, a progress bar and a Cancel button that sets
''' cancelled, which the running loop reads between its steps.
''' </summary>
Public Class frmSuivi
    Inherits System.Windows.Forms.Form

    Public WithEvents ProgressBar1 As New ProgressBar With {.Location = New Point(12, 12), .Size = New Size(400, 20), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
    Public WithEvents btnCancel As New Button With {.Text = "Cancel", .Location = New Point(312, 42), .Size = New Size(100, 24), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
    Public cancelled As Boolean = False

    Public Sub New()
        ClientSize = New Size(424, 78)
        Text = "Progress"
        Controls.Add(ProgressBar1)
        Controls.Add(btnCancel)
    End Sub

    Public Property Title() As String
        Get
            Return Me.Text
        End Get
        Set(ByVal Value As String)
            Me.Text = Value
        End Set
    End Property

    ''' <summary>Shows a new stage: its title, the bar's step and maximum, the bar back at 0.</summary>
    Public Sub changeState(ByVal text As String, ByVal stepSize As Integer, ByVal maximum As Integer)
        Title = text
        ProgressBar1.Value = 0
        ProgressBar1.Maximum = maximum
        ProgressBar1.Step = stepSize
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        cancelled = True
    End Sub
End Class
