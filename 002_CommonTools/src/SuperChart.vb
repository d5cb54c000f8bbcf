' Draws a list of SuperSerie objects as step plots on an NPlot surface and provides toolbar
' actions over that chart. Assigning ListOfSeries stores the list and calls DoPlot. DoPlot clears
' the surface and rebuilds every drawable, axis range, legend and the optional present-time line
' from the list and from the ShowLegend and NowLineShown flags. The reset and now buttons go
' through the same rebuild. The move and zoom buttons swap NPlot mouse interactions held in
' fields, and the copy button reads the plots back from the surface and merges their points by
' date into tab-separated text on the clipboard.
Imports NPlot
Imports NPlot.Windows
Imports NPlot.Windows.PlotSurface2D.Interactions
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO

Public Class SuperChart
    ''' <summary>
    ''' Read by DoPlot on every rebuild and flipped by the legend button, so a legend toggled on
    ''' stays on after a reset or a now-line toggle.
    ''' </summary>
    Public ShowLegend As Boolean = False
    ''' <summary>
    ''' Only DoPlot and the ListOfSeries setter touch this list; the copy button reads data from the
    ''' surface's drawables instead.
    ''' </summary>
    Dim mListOfSeries As New List(Of SuperSerie)

    ''' <summary>
    ''' The interactions are kept as fields so RemoveAllInteractions can remove the same instances
    ''' that the move and zoom buttons added.
    ''' </summary>
    Dim panXInteraction As New HorizontalDrag()
    Dim panYInteraction As New VerticalDrag()
    Dim zoomInteraction As New RubberBandSelection()
    Dim xGuide As New HorizontalGuideline()
    Dim yGuide As New VerticalGuideline()
    Dim axisZoomInteraction As New AxisDrag(True)
    ''' <summary>
    ''' Tracks whether the options box is collapsed; btnHide flips it together with the box width
    ''' and button caption.
    ''' </summary>
    Dim HiddenOptions As Boolean = False
    ''' <summary>
    ''' When True, DoPlot adds a vertical line at the current time; btnNow flips it and rebuilds.
    ''' </summary>
    Dim NowLineShown As Boolean = False

    Public WriteOnly Property ListOfSeries() As List(Of SuperSerie)
        Set(ByVal value As List(Of SuperSerie))
            ' The setter replaces the list and redraws at once, so callers must supply the
            ' complete set of series in one assignment.
            mListOfSeries = value
            DoPlot()
        End Set
    End Property

    ''' <summary>
    ''' Each tooltip handler reassigns its text on every hover of its button, which is enough for
    ''' the ToolTip component to show it.
    ''' </summary>
    Private Sub HideToolTip() Handles btnHide.MouseHover
        toolTip.SetToolTip(btnHide, "Hide/Show Toolbar" & vbCrLf & "(Hides or show the toolbar)")
    End Sub

    Private Sub MoveToolTip() Handles btnMove.MouseHover
        toolTip.SetToolTip(btnMove, "Move" & vbCrLf & "(click and move the mouse on the graph)")
    End Sub

    Private Sub ZoomToolTip() Handles btnZoom.MouseHover
        toolTip.SetToolTip(btnZoom, "Zoom" & vbCrLf & "(click on the graph and select the area to zoom)")
    End Sub

    Private Sub ResetToolTip() Handles btnReset.MouseHover
        toolTip.SetToolTip(btnReset, "Go back" & vbCrLf & "(returns to the general view of the graph)")
    End Sub

    Private Sub LegendToolTip() Handles btnLegend.MouseHover
        toolTip.SetToolTip(btnLegend, "Legend" & vbCrLf & "(Hides or shows the legend info.)")
    End Sub

    Private Sub NowToolTip() Handles btnNow.MouseHover
        toolTip.SetToolTip(btnNow, "Show present time" & vbCrLf & "(Hides or shows a reference line defining the position of the present time)")
    End Sub

    Private Sub CopyToolTip() Handles btnCopy.MouseHover
        toolTip.SetToolTip(btnCopy, "Copy" & vbCrLf & "(copies all the values from the graph to the Clipboard)" & vbCrLf & "Takes into acount the boundaries of the zoom for de date axis")
    End Sub

    Private Sub SettingsToolTip() Handles btnSettings.MouseHover
        toolTip.SetToolTip(btnSettings, "Settings" & vbCrLf & "(modify the parameters of this graph)")
    End Sub

    Private Sub DoPlot()
        Dim AtLeastOneSerieVisible As Boolean
        Dim Mi As Integer
        AtLeastOneSerieVisible = False
        ' If no series is visible, DoPlot does nothing at all, so the surface keeps whatever it
        ' last showed rather than going blank.
        For Mi = 0 To mListOfSeries.Count - 1
            If mListOfSeries(Mi).Visible Then
                AtLeastOneSerieVisible = True
                Exit For
            End If
        Next

        If AtLeastOneSerieVisible Then

            PlotSurface2D2.Clear()

            Dim TitleFont As New Font("Arial", 12)
            Dim AxisLabelFont As New Font("Arial", 12)
            Dim AxisNumbersFont As New Font("Arial", 12)

            PlotSurface2D2.Clear()

            PlotSurface2D2.Title = ""
            PlotSurface2D2.BackColor = Color.White
            PlotSurface2D2.TitleFont = TitleFont

            ' The grid is added first and attached to the bottom and left axes, so it draws
            ' beneath the series added after it.
            PlotSurface2D2.Add(New Grid(), NPlot.PlotSurface2D.XAxisPosition.Bottom, NPlot.PlotSurface2D.YAxisPosition.Left)
            ' Collect the Y maxima of series attached to the top X axis: the left-side ones go
            ' into BottomSerieMaxY and the right-side ones into TopSerieMaxY; both lists drive the
            ' axis ranges set after the loop.
            Dim BottomSerieMaxY As New List(Of Single)
            Dim TopSerieMaxY As New List(Of Single)
            For i = 0 To mListOfSeries.Count - 1
                If mListOfSeries(i).Visible Then

                    ' WORK AROUND BECAUSE OF AN ERROR WITH DYNAMIC SERIES
                    Dim seriesPlot As New StepPlot

                    seriesPlot.AbscissaData = mListOfSeries(i).X
                    seriesPlot.DataSource = mListOfSeries(i).Y

                    seriesPlot.Color = mListOfSeries(i).Color
                    seriesPlot.Label = mListOfSeries(i).Name
                    seriesPlot.Pen.DashStyle = mListOfSeries(i).DashStyle
                    seriesPlot.Pen.StartCap = Drawing2D.LineCap.Round
                    seriesPlot.Pen.Width = mListOfSeries(i).Size

                    ' Each series picks one of four axis pairs from its IsLeftOrRight and
                    ' IsTopOrBottom settings.
                    If mListOfSeries(i).IsLeftOrRight = LeftOrRight.LeftAxis Then

                        If mListOfSeries(i).IsTopOrBottom = TopOrBottom.BottomAxis Then
                            PlotSurface2D2.Add(seriesPlot, NPlot.PlotSurface2D.XAxisPosition.Bottom, NPlot.PlotSurface2D.YAxisPosition.Left)
                        Else
                            PlotSurface2D2.Add(seriesPlot, NPlot.PlotSurface2D.XAxisPosition.Top, NPlot.PlotSurface2D.YAxisPosition.Left)
                        End If


                        ' The label is overwritten by each visible left-side series, so the last
                        ' one in list order names the axis.
                        PlotSurface2D2.YAxis1.Label = mListOfSeries(i).Units
                        PlotSurface2D2.YAxis1.LabelFont = AxisLabelFont
                        PlotSurface2D2.YAxis1.TickTextFont = AxisNumbersFont
                        ' A left series on the top X axis reverses YAxis1, so zero is at the top
                        ' and values grow downwards, hanging from the top edge.
                        If mListOfSeries(i).IsTopOrBottom = TopOrBottom.TopAxis Then
                            PlotSurface2D2.YAxis1.Reversed = True
                            BottomSerieMaxY.Add(mListOfSeries(i).Y.Max)
                        End If
                    Else
                        If mListOfSeries(i).IsTopOrBottom = TopOrBottom.BottomAxis Then
                            PlotSurface2D2.Add(seriesPlot, NPlot.PlotSurface2D.XAxisPosition.Bottom, NPlot.PlotSurface2D.YAxisPosition.Right)
                        Else
                            PlotSurface2D2.Add(seriesPlot, NPlot.PlotSurface2D.XAxisPosition.Top, NPlot.PlotSurface2D.YAxisPosition.Right)
                        End If

                        PlotSurface2D2.YAxis2.Label = mListOfSeries(i).Units
                        PlotSurface2D2.YAxis2.LabelFont = AxisLabelFont

                        PlotSurface2D2.YAxis2.TickTextFont = AxisNumbersFont
                        If mListOfSeries(i).IsTopOrBottom = TopOrBottom.TopAxis Then
                            PlotSurface2D2.YAxis2.Reversed = True
                            TopSerieMaxY.Add(mListOfSeries(i).Y.Max)
                        End If
                    End If

                    ' XAxis1 is styled only when the surface has one; the same settings are
                    ' applied again on each visible series, which is harmless.
                    If PlotSurface2D2.XAxis1 IsNot Nothing Then
                        PlotSurface2D2.XAxis1.LabelFont = AxisLabelFont
                        PlotSurface2D2.XAxis1.TickTextFont = AxisNumbersFont
                        PlotSurface2D2.XAxis1.TicksLabelAngle = 0
                        PlotSurface2D2.XAxis1.TickTextNextToAxis = True
                        PlotSurface2D2.XAxis1.FlipTicksLabel = True
                        PlotSurface2D2.XAxis1.LabelOffset = 50
                        PlotSurface2D2.XAxis1.LabelOffsetAbsolute = True
                    End If

                    If PlotSurface2D2.XAxis2 IsNot Nothing Then
                        PlotSurface2D2.XAxis2.HideTickText = True

                    End If

                    AtLeastOneSerieVisible = True
                End If
            Next
            ' The range is set to five times the largest maximum so the reversed series fill only
            ' the top fifth. For example, a maximum of 20 gives a range of 0 to 100, so the values
            ' 0 to 20 occupy the upper 20% of the height.
            If BottomSerieMaxY.Count > 0 Then
                PlotSurface2D2.YAxis1.WorldMax = 5 * BottomSerieMaxY.Max
                PlotSurface2D2.YAxis1.WorldMin = 0
            End If
            If TopSerieMaxY.Count > 0 Then
                PlotSurface2D2.YAxis2.WorldMax = 5 * TopSerieMaxY.Max
                PlotSurface2D2.YAxis2.WorldMin = 0
            End If

            ' Same legend setup as btnLegend_Click, so toggling the legend and rebuilding give the
            ' same layout.
            If ShowLegend Then
                Dim l As New Legend
                l.AttachTo(NPlot.PlotSurface2D.XAxisPosition.Top, NPlot.PlotSurface2D.YAxisPosition.Right)
                l.VerticalEdgePlacement = Legend.Placement.Inside
                l.HorizontalEdgePlacement = Legend.Placement.Outside
                l.BorderStyle = LegendBase.BorderType.Line
                l.YOffset = -20
                PlotSurface2D2.Legend = l
            Else
                PlotSurface2D2.Padding = 10
            End If

            ' Vertical line at the current time, spanning the YAxis1 world range computed above
            ' (YAxis2 when every series is on the right), so it must come after the axis ranges
            ' are set.
            If NowLineShown Then
                Dim nowLine As New LinePlot

                Dim XArray(1) As DateTime
                Dim YArray(1) As Single
                ' Falls back to YAxis2 when YAxis1 is Nothing, which is the case when every
                ' visible series sits on the right.
                Dim YAxis As Axis = If(PlotSurface2D2.YAxis1, PlotSurface2D2.YAxis2)
                ' Both points share the same time, making the line vertical; the value is read
                ' when DoPlot runs, so the line stays where it is until the next rebuild.
                XArray(0) = Now
                XArray(1) = Now
                YArray(0) = YAxis.WorldMin
                YArray(1) = YAxis.WorldMax

                nowLine.AbscissaData = XArray
                nowLine.DataSource = YArray

                nowLine.Color = Color.Gray
                nowLine.Label = "Now"
                nowLine.Pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Solid
                nowLine.Pen.StartCap = System.Drawing.Drawing2D.LineCap.Round
                nowLine.Pen.Width = 2
                PlotSurface2D2.Add(nowLine)

            End If

            PlotSurface2D2.Inner.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

            ' DateTimeToolTip makes the surface show hover positions as dates, matching the
            ' DateTime abscissa data of the series.
            PlotSurface2D2.DateTimeToolTip = True
            PlotSurface2D2.Refresh()
        End If
    End Sub

    Private Sub PlotSurface2D2_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub btnMove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMove.Click
        ' Previous interactions are removed first so move and zoom never stay active at the same
        ' time.
        RemoveAllInteractions()
        PlotSurface2D2.Cursor = Cursors.NoMove2D
        PlotSurface2D2.AddInteraction(panXInteraction)
        PlotSurface2D2.AddInteraction(panYInteraction)


    End Sub

    Private Sub btnZoom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoom.Click
        RemoveAllInteractions()
        PlotSurface2D2.Cursor = Cursors.Cross
        PlotSurface2D2.AddInteraction(zoomInteraction)

    End Sub

    ''' <summary>
    ''' Rebuilding through DoPlot clears the surface and re-adds the plots, so the axis ranges come
    ''' from the data again and any pan or zoom is dropped.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        RemoveAllInteractions()
        DoPlot()
    End Sub

    ''' <summary>
    ''' Removes all three active-mode interactions and restores the arrow cursor; this is public so
    ''' a host can leave move or zoom mode.
    ''' </summary>
    Public Sub RemoveAllInteractions()
        PlotSurface2D2.RemoveInteraction(panXInteraction)
        PlotSurface2D2.RemoveInteraction(panYInteraction)
        PlotSurface2D2.RemoveInteraction(zoomInteraction)
        PlotSurface2D2.Cursor = Cursors.Arrow
    End Sub

    Private Sub btnSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSettings.Click
    End Sub

    Private Sub btnLegend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLegend.Click
        ShowLegend = Not ShowLegend
        ' Only the legend and margins change here, and Refresh redraws without going through
        ' DoPlot.
        If ShowLegend Then
            PlotSurface2D2.Padding = 10
            Dim l As New Legend
            l.AttachTo(NPlot.PlotSurface2D.XAxisPosition.Top, NPlot.PlotSurface2D.YAxisPosition.Right)
            l.VerticalEdgePlacement = Legend.Placement.Inside
            l.HorizontalEdgePlacement = Legend.Placement.Outside
            l.BorderStyle = LegendBase.BorderType.Line

            l.YOffset = -20
            PlotSurface2D2.Legend = l

        Else
            PlotSurface2D2.Legend = Nothing
            PlotSurface2D2.Padding = 10
            ' The margin is set only when hiding the legend, so the space at the top stays after
            ' the legend is shown again.
            PlotSurface2D2.Margin = New System.Windows.Forms.Padding(10, 40, 10, 10)
        End If
        PlotSurface2D2.Refresh()
    End Sub

    Private Sub btnHide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHide.Click
        If Not HiddenOptions Then
            ' A width of 29 leaves only the hide button visible; 224 restores the full options
            ' box.
            gbxOptions.Width = 29
            btnHide.Text = ">"
            HiddenOptions = True
        Else
            gbxOptions.Width = 224
            btnHide.Text = "<"
            HiddenOptions = False
        End If
    End Sub

    Private Sub btnNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNow.Click
        NowLineShown = Not NowLineShown
        ' A full rebuild is needed because the now line is a drawable that must be added to or
        ' left out of the cleared surface.
        DoPlot()
    End Sub

    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy.Click
        Cursor.Current = Cursors.WaitCursor

        ' Each entry holds a plot's label, its X and Y arrays, and the current bottom-axis date
        ' range taken from XAxis1.
        Dim ListOfAxis As New List(Of singleAxis)
        For i = 0 To PlotSurface2D2.Drawables.Count - 1
            Dim plot As Object = Nothing
            Try
                ' The series are step plots and the now line is a line plot. The cast throws for
                ' other drawables, such as the Grid; the exception is swallowed.
                If TypeOf PlotSurface2D2.Drawables(i) Is StepPlot Then plot = PlotSurface2D2.Drawables(i) Else plot = CType(PlotSurface2D2.Drawables(i), LinePlot)
            Catch ex As Exception
            End Try
            ' plot is late bound, so the property and method calls below are resolved at run time
            ' on either a StepPlot or a LinePlot. The now line is therefore copied as a column
            ' labelled Now.
            If plot IsNot Nothing Then

                Dim xAxis As Axis = plot.SuggestXAxis()
                Dim yAxis As Axis = plot.SuggestYAxis()

                Dim rect As New RectangleD(xAxis.WorldMin, yAxis.WorldMin, xAxis.WorldMax - xAxis.WorldMin, yAxis.WorldMax - yAxis.WorldMin)
                Dim XArray As Array = plot.AbscissaData
                Dim YArray As Array = plot.DataSource

                ' The XAxis1 world bounds are numeric tick values, turned back into dates with
                ' DateTime.FromBinary.
                ListOfAxis.Add(New singleAxis(plot.Label, XArray, YArray, DateTime.FromBinary(PlotSurface2D2.XAxis1.WorldMin), DateTime.FromBinary(PlotSurface2D2.XAxis1.WorldMax)))
            End If

        Next


        Dim dst As New System.Text.StringBuilder()
        ' The header row is Date followed by one tab-separated column name per plot, in the order
        ' the plots were drawn.
        dst.Append("Date" & vbTab)
        For i = 0 To ListOfAxis.Count - 1
            dst.Append(ListOfAxis.Item(i).Name & vbTab)
        Next
        dst.Append(vbCrLf)


        ' One read cursor per plot; each indexes the next point of that plot still to be written.
        Dim ListOfIndexes(ListOfAxis.Count - 1) As Integer
        For i = 0 To ListOfIndexes.Length - 1
            ListOfIndexes(i) = 0
        Next
        ' NextDates holds the current date of every plot that still has points left; its minimum
        ' is the date of the next output row.
        Dim NextDates As New List(Of DateTime)
        For i = 0 To ListOfAxis.Count - 1
            If (ListOfAxis(i).X.Length > 0) And (ListOfIndexes(i) <= ListOfAxis(i).X.Length - 1) Then
                NextDates.Add(ListOfAxis(i).X(ListOfIndexes(i)))
            End If
        Next

        ' The progress bar maximum is the total point count, and its value is the sum of the
        ' cursors, i.e. the points written so far.
        Dim TotalNumberOfValues As Integer = 0

        For Mi = 0 To ListOfAxis.Count - 1
            TotalNumberOfValues += ListOfAxis(Mi).X.Count
        Next

        Dim frm As New frmSuivi
        frm.ProgressBar1.Maximum = TotalNumberOfValues
        frm.Text = "Copying..."
        Application.DoEvents()
        frm.Show()

        ' With no points at all, nothing is placed on the clipboard and the progress form is just
        ' closed.
        If NextDates.Count > 0 Then
            Dim minDate As DateTime = NextDates.Min
            ' This is a merge by date. For example, with plot A at dates 1 and 3 and plot B at
            ' dates 2 and 3, it writes row 1 with only A's value, row 2 with only B's value, and
            ' row 3 with both.
            Do
                frm.ProgressBar1.Value = ListOfIndexes.Sum
                frm.Refresh()
                Application.DoEvents()
                If NextDates.Count > 0 Then

                    dst.Append(minDate & vbTab)
                    For Mi = 0 To ListOfAxis.Count - 1
                        ' A plot whose current date is later than minDate gets an empty cell,
                        ' which keeps the columns aligned with the header.
                        If (ListOfIndexes(Mi) <= ListOfAxis(Mi).X.Length - 1) AndAlso ListOfAxis(Mi).X(ListOfIndexes(Mi)) = minDate Then
                            dst.Append(ListOfAxis(Mi).Y(ListOfIndexes(Mi)) & vbTab)
                        Else
                            dst.Append(vbTab)
                        End If
                    Next
                    dst.Append(vbCrLf)

                    ' Only the plots that contributed to this row advance. A date repeated within
                    ' one plot therefore produces two rows with the same date, each taking one of
                    ' its values.
                    For Mi = 0 To ListOfAxis.Count - 1
                        If (ListOfAxis(Mi).X.Length > 0) And (ListOfIndexes(Mi) <= ListOfAxis(Mi).X.Length - 1) Then
                            If ListOfAxis(Mi).X(ListOfIndexes(Mi)) = minDate Then
                                ListOfIndexes(Mi) += 1
                            End If
                        End If
                    Next
                End If
                ' The next dates are gathered again from the advanced cursors; the loop ends once
                ' every plot is exhausted.
                NextDates.Clear()
                For i = 0 To ListOfAxis.Count - 1
                    If (ListOfAxis(i).X.Length > 0) And (ListOfIndexes(i) <= ListOfAxis(i).X.Length - 1) Then
                        NextDates.Add(ListOfAxis(i).X(ListOfIndexes(i)))
                    End If
                Next
                If NextDates.Count > 0 Then
                    minDate = NextDates.Min
                End If
            Loop Until NextDates.Count = 0
            frm.Close()
            ' Passing True keeps the text on the clipboard after the application exits; dates and
            ' values are formatted with the current culture.
            System.Windows.Forms.Clipboard.SetDataObject(dst.ToString, True)
        End If
        frm.Close()
        Cursor.Current = Cursors.Arrow
    End Sub

End Class
