Imports System.Windows.Forms

''' <summary>
''' Answers the next modal box a test opens, as a user would: a message box gets the named
''' button, a file dialog gets the file name typed in and its Save or Open button pressed.
''' </summary>
Public Class DialogAnswerer
    Implements IDisposable
    Private WithEvents mTimer As New Timer With {.Interval = 150}
    Private ReadOnly mAnswer As String

    Public Sub New(ByVal answer As String)
        mAnswer = answer
        mTimer.Start()
    End Sub

    Private Shared Function AllControls(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    Private Sub Answer() Handles mTimer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal Then Continue For
            Dim buttons = AllControls(f).OfType(Of Button)().ToList()
            Dim fileName = AllControls(f).OfType(Of ComboBox)().FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            If fileName IsNot Nothing Then
                fileName.Text = mAnswer
                buttons.First(Function(b) {"Save", "Open"}.Contains(b.Text.Replace("&", ""))).PerformClick()
            Else
                buttons.First(Function(b) b.Text.Replace("&", "") = mAnswer).PerformClick()
            End If
            mTimer.Stop()
            Return
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
    End Sub
End Class
