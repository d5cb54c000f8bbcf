Imports System.Drawing
Imports System.Windows.Forms
Imports CommonTools

Public Class CommonToolsFormsTests
    Private Shared ReadOnly T0 As New Date(2020, 1, 1)

    ''' <summary>
    ''' Searches all nested controls. Single throws when no control, or more than one, has the name,
    ''' so a renamed control fails the test at once.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return CType(parent.Controls.Find(name, True).Single(), T)
    End Function

    <Fact>
    Public Sub ShowTextClosesByItselfUnlessToldNotTo()
        ' Both forms start with auto close on. The title carries the test assembly name, the
        ' report name and the countdown.
        Dim closing As New frmShowText("Report") With {.autoClose = True}
        Dim staying As New frmShowText("Report") With {.autoClose = True}
        Assert.Equal("BraviNoTests // Report (closed in 8 seconds..)", closing.Text)
        closing.Show()
        staying.Show()
        ' Only staying is told not to close. After 8.6 s, just past the 8-second countdown,
        ' closing must be disposed while staying is still shown.
        staying.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Don't Close").PerformClick()
        Pump(8600)
        Assert.True(closing.IsDisposed)
        Assert.True(staying.Visible)
        staying.Close()
    End Sub

    <Fact>
    Public Sub CountDownCountsAndCloses()
        ' A one-second countdown: after about 1.3 s the title reads "0 seconds left", and about
        ' 1.2 s later the form has disposed itself.
        Dim frm As New frmCountDown(1)
        frm.Show()
        Pump(1300)
        Assert.Equal("0 seconds left", frm.Title)
        Pump(1200)
        Assert.True(frm.IsDisposed)
    End Sub

    <Fact>
    Public Sub ChartShowsTheSeriesAndCopiesTheMergedTable()
        ' B starts an hour after A, so the two series share only the last two times.
        Dim xs As New List(Of Date()) From {New Date() {T0, T0.AddHours(1), T0.AddHours(2)}, New Date() {T0.AddHours(1), T0.AddHours(2)}}
        Dim ys As New List(Of Single()) From {New Single() {1, 2, 3}, New Single() {5, 6}}
        Using frm As New frmShapeGraph(xs, ys, New List(Of String) From {"A", "B"}, New List(Of String) From {"mm", "mm"}, New List(Of Color) From {Color.Red, Color.Blue})
            frm.Show()
            Pump(200)
            Dim surface = Find(Of NPlot.Windows.PlotSurface2D)(frm, "PlotSurface2D2")
            Assert.Null(surface.XAxis2)
            ' Dates are plotted as their tick counts. The Y maximum of 6 is the largest value
            ' across both series.
            Assert.Equal(CDbl(T0.Ticks), surface.XAxis1.WorldMin)
            Assert.Equal(6.0, surface.YAxis1.WorldMax)
            Assert.False(surface.YAxis1.Reversed)
            Assert.NotNull(surface.Legend)

            ' Copy is expected to merge the series into one row per distinct time, with a tab
            ' after every cell and an empty cell where a series has no value. At T0 the row is
            ' "1", then an empty cell for B.
            Find(Of Button)(frm, "btnCopy").PerformClick()
            Dim expected = "Date" & vbTab & "A" & vbTab & "B" & vbTab & vbCrLf &
                T0 & vbTab & "1" & vbTab & vbTab & vbCrLf &
                T0.AddHours(1) & vbTab & "2" & vbTab & "5" & vbTab & vbCrLf &
                T0.AddHours(2) & vbTab & "3" & vbTab & "6" & vbTab & vbCrLf
            Assert.Equal(expected, Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub ChartToolbarActions()
        ' The single-series constructor is expected to leave two drawables on the surface after
        ' Show.
        Using frm As New frmShapeGraph({T0, T0.AddHours(1)}, {1, 2}, "Flow", "m3/s")
            frm.Show()
            Dim surface = Find(Of NPlot.Windows.PlotSurface2D)(frm, "PlotSurface2D2")
            Assert.Equal(2, surface.Drawables.Count)
            ' Legend clears the legend, and Now adds a line plot labelled "Now". Zoom, Move and
            ' Reset each set the surface cursor the assertions name.
            Find(Of Button)(frm, "btnLegend").PerformClick()
            Assert.Null(surface.Legend)
            Find(Of Button)(frm, "btnNow").PerformClick()
            Assert.Equal("Now", surface.Drawables.OfType(Of NPlot.LinePlot)().Last().Label)
            Find(Of Button)(frm, "btnZoom").PerformClick()
            Assert.Equal(Cursors.Cross, surface.Cursor)
            Find(Of Button)(frm, "btnMove").PerformClick()
            Assert.Equal(Cursors.NoMove2D, surface.Cursor)
            Find(Of Button)(frm, "btnReset").PerformClick()
            Assert.Equal(Cursors.Arrow, surface.Cursor)
            Dim toolbar = Find(Of GroupBox)(frm, "gbxOptions")
            ' The first Hide click narrows the options box to 29 px; the second restores it to 224
            ' px.
            Find(Of Button)(frm, "btnHide").PerformClick()
            Assert.Equal(29, toolbar.Width)
            Find(Of Button)(frm, "btnHide").PerformClick()
            Assert.Equal(224, toolbar.Width)
            ' Assigning ListOfSeries replaces the plotted data, so the last line plot takes the
            ' new series' values.
            Find(Of SuperChart)(frm, "SuperChart1").ListOfSeries = New List(Of SuperSerie) From {New SuperSerie("Rain", LeftOrRight.RightAxis, TopOrBottom.BottomAxis, Color.Blue, Drawing2D.DashStyle.Solid, 1, {T0, T0.AddHours(1)}, {1, 2}, 0, 1, "mm")}
            Assert.Equal(New Single() {1, 2}, surface.Drawables.OfType(Of NPlot.LinePlot)().Last().DataSource)
            ' Lets pending painting run before the form is disposed.
            Pump(100)
        End Using
    End Sub
End Class

Public Class ShowTreeTests

    ''' <summary>Right-clicks the node as a user would, then picks the context-menu entry.</summary>
    Private Shared Sub Menu(ByVal frm As frmShowTree, ByVal node As TreeNode, ByVal entry As String)
        ' TreeView1_MouseClick and _ContextMenuStrip1 are private, so they are reached by
        ' reflection. Clicking 2 px inside the node's bounds makes the handler hit that node.
        Dim bounds = node.Bounds
        Dim handler = GetType(frmShowTree).GetMethod("TreeView1_MouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        handler.Invoke(frm, {frm.TreeView1, New MouseEventArgs(MouseButtons.Right, 1, bounds.X + 2, bounds.Y + 2, 0)})
        Dim strip = CType(GetType(frmShowTree).GetField("_ContextMenuStrip1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm), ContextMenuStrip)
        ' Single throws if no menu entry has exactly this text.
        strip.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = entry).PerformClick()
        ' Closing the strip means the next call starts again from a closed menu.
        strip.Close()
    End Sub

    Private Shared Function NewTree() As frmShowTree
        ' treeType 7 is the value refreshTree is later expected to raise. The leaf tags are the
        ' codes that sendGraphCode sends.
        Dim frm As New frmShowTree With {.resultsMode = True, .treeType = 7}
        Dim root = frm.TreeView1.Nodes.Add("Results")
        Dim station = root.Nodes.Add("Sion")
        station.Nodes.Add("Flow").Tag = "code-flow"
        station.Nodes.Add("Rain").Tag = "code-rain"
        ' Nodes must be expanded and the form shown and pumped so that their Bounds are real; a
        ' node that is not displayed has empty bounds.
        root.ExpandAll()
        frm.Show()
        Pump(100)
        Return frm
    End Function

    <Fact>
    Public Sub NodesAreCopiedPastedDeletedAndTheirValuesCopied()
        Using frm = NewTree()
            Dim root = frm.TreeView1.Nodes(0)
            Dim sion = root.Nodes(0)
            Menu(frm, root, "Copy Node")
            Menu(frm, sion, "Copy Node")
            ' Sion was copied last, so pasting on the root adds a second Sion with both its
            ' children. The later copy replaces the earlier one.
            Menu(frm, root, "Paste Node")
            Assert.Equal(2, root.Nodes.Count)
            Assert.Equal(2, root.Nodes(1).Nodes.Count)
            ' Answers the delete confirmation with Yes.
            Using New DialogAnswerer("Yes")
                Menu(frm, root.Nodes(1), "Delete Node")
            End Using
            Assert.Equal(1, root.Nodes.Count)
            Menu(frm, sion.Nodes(0), "Copy This Value")
            Assert.Equal("Flow", Clipboard.GetText())
            Menu(frm, sion, "Copy All Values From This Node (recursive)")
            ' A recursive copy writes one line per node, each indented by one tab per level below
            ' the starting node and ended by CRLF.
            Assert.Equal("Sion" & vbCrLf & vbTab & "Flow" & vbCrLf & vbTab & "Rain" & vbCrLf, Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub GraphListIsSentSavedAndLoaded()
        Using frm = NewTree(), dir As New TempFolder
            Dim sent As New List(Of String)
            Dim refreshed As Integer = -1
            AddHandler frm.sendGraphCode, Sub(codes) sent.AddRange(codes)
            AddHandler frm.refreshTree, Sub(t) refreshed = t
            Dim sion = frm.TreeView1.Nodes(0).Nodes(0)
            ' Show sends the listed code together with the shown one: code-flow, then code-rain.
            Menu(frm, sion.Nodes(0), "Add This Graph to List")
            Menu(frm, sion.Nodes(1), "Show This Graph")
            Assert.Equal({"code-flow", "code-rain"}, sent.ToArray())
            sent.Clear()
            Menu(frm, sion.Nodes(1), "Add This Graph to List")
            Using New DialogAnswerer(dir.File("list.xml"))
                Menu(frm, sion.Nodes(1), "Save List")
            End Using
            Assert.Contains("code-rain", File.ReadAllText(dir.File("list.xml")))
            Menu(frm, sion.Nodes(1), "Clear List")
            Using New DialogAnswerer(dir.File("list.xml"))
                Menu(frm, sion.Nodes(1), "Load List")
            End Using
            ' After the clear, the only code sent across adding, saving, clearing and loading is
            ' code-rain, once.
            Assert.Equal({"code-rain"}, sent.ToArray())
            Menu(frm, sion, "Refresh All Data")
            ' Refresh raises the form's treeType and empties the tree.
            Assert.Equal(7, refreshed)
            Assert.Equal(0, frm.TreeView1.Nodes.Count)
        End Using
    End Sub
End Class
