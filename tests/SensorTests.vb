Imports BraviNo

Public Class SensorTests
    Private Shared ReadOnly T0 As New Date(2020, 1, 1)

    <Fact>
    Public Sub InterpolationModesPickTheNeighbourOrTheLine()
        Dim s = HourlySensor("T", SensorCategoryEnum.Temperature, T0, 10, 20)
        Dim mid = T0.AddMinutes(15)
        ' The values are 10 at T0 and 20 an hour later. At 15 minutes, linear interpolation gives
        ' 10 + 0.25 × 10 = 12.5.
        Assert.Equal(12.5F, s.interpolate(mid))
        s.InterpolationMode = SensorInterpolationModeEnum.ConstantAfter
        ' ConstantAfter holds the earlier value, 10, and ConstantBefore takes the next one, 20.
        Assert.Equal(10.0F, s.interpolate(mid))
        s.InterpolationMode = SensorInterpolationModeEnum.ConstantBefore
        Assert.Equal(20.0F, s.interpolate(mid))
        ' Beyond the last value, at 01:00, interpolate returns 0.
        Assert.Equal(0.0F, s.interpolate(T0.AddHours(2)))
    End Sub

    <Fact>
    Public Sub IntervalMeanMinMaxAndEvents()
        Dim s = HourlySensor("T", SensorCategoryEnum.Temperature, T0, 10, 20, 30)
        ' The expected means for 10, 20, 30 are 20 over the two hours, 15 between 15 and 45
        ' minutes, and 10 over the first hour.
        Assert.Equal(20.0F, s.MeanValue(T0, T0.AddHours(2)))
        Assert.Equal(15.0F, s.MeanValue(T0.AddMinutes(15), T0.AddMinutes(45)))
        Assert.Equal(10.0F, s.MeanValue(T0, T0.AddHours(1)))
        Assert.Equal(20.0F, s.MinValue(T0.AddHours(1), T0.AddHours(2)))
        ' The interval end is interpolated: 25 at 90 minutes beats the stored 20, so MaxValue
        ' returns 25.
        Assert.Equal(25.0F, s.MaxValue(T0, T0.AddMinutes(90)))
        ' Over 30 to 150 minutes the ends interpolate to 15 and 35 (rising) or 55 and 35
        ' (falling). These end values are the expected extremes.
        Assert.Equal(15.0F, HourlySensor("R", SensorCategoryEnum.None, T0, 10, 20, 30, 40).MinValue(T0.AddMinutes(30), T0.AddMinutes(150)))
        Assert.Equal(55.0F, HourlySensor("F", SensorCategoryEnum.None, T0, 60, 50, 40, 30).MaxValue(T0.AddMinutes(30), T0.AddMinutes(150)))
        ' For the values 1, 5, 6, 2, 7 with threshold 5, the test expects 2 events.
        Assert.Equal(2.0F, HourlySensor("E", SensorCategoryEnum.None, T0, 1, 5, 6, 2, 7).CountEvents(5))
        Dim empty As New MeasuredSensor("X", SensorCategoryEnum.None, SensorUnitEnum.None)
        Assert.Equal({0.0F, 0.0F}, {empty.MinValue, empty.MaxValue})
    End Sub

    <Fact>
    Public Sub AddOrReplaceExtendsBothEndsAndCleanCuts()
        Dim s = HourlySensor("T", SensorCategoryEnum.Temperature, T0, 10, 20)
        ' The gap at 02:00 is filled by linear interpolation, giving 35 midway between 20 and 50.
        s.AddOrReplace(T0.AddHours(3), 50)
        Assert.Equal(New Single() {10, 20, 35, 50}, s.Values)
        ' Adding before the start prepends the value and moves FirstTime back an hour. A date
        ' already present has its value replaced.
        s.AddOrReplace(T0.AddHours(-1), 5)
        Assert.Equal(T0.AddHours(-1), s.FirstTime)
        Assert.Equal(New Single() {5, 10, 20, 35, 50}, s.Values)
        s.AddOrReplace(T0, 11)
        Assert.Equal(11.0F, s.Values(1))
        ' Clean keeps 00:00 to 02:00 inclusive.
        s.Clean(T0, T0.AddHours(2))
        Assert.Equal(New Single() {11, 20, 35}, s.Values)
        Assert.Equal(T0, s.FirstTime)
    End Sub

    <Fact>
    Public Sub BadValuesAndSmoothing()
        Dim s = HourlySensor("T", SensorCategoryEnum.None, T0, 1, -9999, -9999, 4)
        ' Bad markers are separated by "/". Each bad value is replaced by the last good one before
        ' it, so 1,-9999,-9999,4 becomes 1,1,1,4.
        s.CleanBadValues("-9999/NaN")
        Assert.Equal(New Single() {1, 1, 1, 4}, s.Values)
        Dim badFirst = HourlySensor("T", SensorCategoryEnum.None, T0, -9999, 2, 3)
        badFirst.CleanBadValues("-9999")
        ' A bad first value has no earlier good value and stays as it is.
        Assert.Equal(New Single() {-9999, 2, 3}, badFirst.Values)
        Dim gap = HourlySensor("T", SensorCategoryEnum.None, T0, 1, Single.NaN, 3)
        gap.CleanBadValues("NaN")
        Assert.Equal(New Single() {1, 1, 3}, gap.Values)
        Dim spike = HourlySensor("T", SensorCategoryEnum.None, T0, 1, 1, 1, 1, 1, 1, 1, 1, 90, 1, 1, 1, 1, 1, 1, 1, 1)
        ' The 90 spike at index 8 must be pulled below 20 by the 7-point smoothing.
        spike.CorrectBadValuesBySmoothByMoving(7)
        Assert.True(spike.Values(8) < 20)
        Dim ramp = HourlySensor("T", SensorCategoryEnum.None, T0, 0, 3, 0, 3, 0)
        ' On 0,3,0,3,0 with a 3-point window the test expects 1 first and 4/3 next, compared to
        ' four decimal places.
        ramp.SmoothByMovingAverage(3)
        Assert.Equal(1.0F, ramp.Values(0))
        Assert.Equal(4.0F / 3, ramp.Values(1), 4)
    End Sub

    <Fact>
    Public Sub ChangeOfTimeStepResamples()
        Dim s = HourlySensor("T", SensorCategoryEnum.None, T0, 0, 10, 20)
        ' Resampling hourly 0, 10, 20 at 1800 s interpolates the half hours, giving 0,5,10,15,20.
        s.ModifySensorWithOtherConstantTimeStep(T0, 1800)
        Assert.Equal(New Single() {0, 5, 10, 15, 20}, s.Values)
        Assert.Equal(1800, s.TimeStep)
        ' Starting at 30 minutes with 3600 s keeps the values 5 and 15.
        s.ModifySensorWithOtherConstantTimeStep(T0.AddMinutes(30), 3600)
        Assert.Equal(New Single() {5, 15}, s.Values)
        Assert.Equal(T0.AddMinutes(30), s.FirstTime)
        Dim points As New List(Of Point) From {New Point(T0, 1), New Point(T0.AddMinutes(10), 2), New Point(T0.AddMinutes(30), 4)}
        ' The points are 10 and 20 minutes apart, and the smaller gap, 600 s, is chosen.
        Assert.Equal(600, s.DefineTimeStep(points))
        ' Filling at 600 s interpolates the missing 20-minute value as 3, between 2 and 4.
        s.FillSensorConstantTimeStep(points, 600)
        Assert.Equal(New Single() {1, 2, 3, 4}, s.Values)
    End Sub

    <Fact>
    Public Sub PasteReadsDatesAndValuesFromTheClipboard()
        Dim s As New MeasuredSensor("T", SensorCategoryEnum.None, SensorUnitEnum.None)
        ' The clipboard rows are split by vbCr, each with a date and a value separated by a tab.
        ' The hourly dates give a 3600 s step.
        Dim text = String.Join(vbCr, {T0.ToString() & vbTab & "1", T0.AddHours(1).ToString() & vbTab & "2"})
        Windows.Forms.Clipboard.SetText(text)
        s.Paste()
        Assert.Equal(New Single() {1, 2}, s.Values)
        Assert.Equal(3600, s.TimeStep)
        ' The variable-step paste takes comma-separated rows, then fills a constant step as in the
        ' test above.
        Windows.Forms.Clipboard.SetText(String.Join(vbCr, {T0.ToString() & ",1", T0.AddMinutes(10).ToString() & ",2", T0.AddMinutes(30).ToString() & ",4"}))
        s.PasteVariableTimeStep()
        Assert.Equal(New Single() {1, 2, 3, 4}, s.Values)
        Assert.Equal(T0.AddMinutes(30), s.LastTime)
    End Sub
End Class
