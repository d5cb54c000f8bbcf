Imports System.Windows.Forms
Imports CommonTools

Public Class CommonToolsWindowsTests

    ''' <summary>
    ''' One property and one plain field; the grid is expected to show and write back both.
    ''' </summary>
    Public Class Settings
        Public Property Threshold As Integer = 5
        Public Label As String = "gauge"
    End Class

    <Fact>
    Public Sub DatesRoundTripThroughText()
        Dim d As New Date(2021, 3, 4, 5, 6, 7, 891)
        ' 891 ms plus 1234 ticks: the text form must keep sub-millisecond ticks for the dates to
        ' compare equal.
        d = d.AddTicks(1234)
        Assert.Equal(d, FormatTools.stringToDate(FormatTools.dateToString(d)))
    End Sub

    <Fact>
    Public Sub ConfigVisualizerShowsAndWritesBackPropertiesAndFields()
        Dim target As New Settings
        Using frm As New frmConfigVisualizer
            frm.MyObject = target
            frm.Show()
            Dim grid = frm.Controls.OfType(Of PropertyGrid)().Single()
            ' The grid's selected object wraps target, so values set through its descriptors must
            ' reach target's property and field.
            Dim props = System.ComponentModel.TypeDescriptor.GetProperties(grid.SelectedObject)
            Assert.Equal(5, props("Threshold").GetValue(grid.SelectedObject))
            Assert.Equal("gauge", props("Label").GetValue(grid.SelectedObject))
            props("Threshold").SetValue(grid.SelectedObject, 12)
            props("Label").SetValue(grid.SelectedObject, "river")
            Assert.Equal(12, target.Threshold)
            Assert.Equal("river", target.Label)
            frm.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Save to File").PerformClick()
            Assert.True(frm.SaveToFile)
        End Using
    End Sub

    <Fact>
    Public Sub ProgressWindowCancelButtonSetsCancelled()
        Using frm As New frmSuivi
            frm.Show()
            frm.changeState("Stage 2", 1, 10)
            frm.ProgressBar1.PerformStep()
            Assert.Equal("Stage 2", frm.Title)
            ' Starting from 0, one PerformStep after changeState leaves Value at 1.
            Assert.Equal(1, frm.ProgressBar1.Value)
            Assert.False(frm.cancelled)
            ' The form's only button is expected to set cancelled.
            frm.Controls.OfType(Of Button)().Single().PerformClick()
            Assert.True(frm.cancelled)
        End Using
    End Sub
End Class
