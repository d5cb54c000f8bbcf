Imports System.ComponentModel

''' <summary>
''' Abstract base for one time series. It holds a value array, the time of the first value and a
''' fixed TimeStep in seconds. The value at index i belongs to FirstTime + i * TimeStep.
''' </summary>
Public MustInherit Class Sensor
    'This class models the data for a description of a sensor
    'It is designed not to be instanciable so it can be only inherited
    Private mCategory As SensorCategoryEnum
    Private mUnit As SensorUnitEnum
    Private mDescription As String = "New Sensor"
    Private mInterpolationMode As SensorInterpolationModeEnum = SensorInterpolationModeEnum.Linear
    'to identify uniquely the sensor
    Private mKey As String
    'This variable contains the time step in seconds
    Public TimeStep As Integer = 3600

    Public MustOverride ReadOnly Property Type As SensorTypeEnum
    Public MustOverride Sub Write(ByRef BW As IO.BinaryWriter)
    Public MustOverride Sub ReadFromSingle(ByRef BR As IO.BinaryReader, ByVal Version As Single, Optional ByVal TimeStep As Integer = 0)
    Public MustOverride Sub ReadFromDouble(ByRef BR As IO.BinaryReader, ByVal Version As Single, Optional ByVal TimeStep As Integer = 0)
    Public MustOverride Property SchemaData As SensorSchemaData
    Public MustOverride Function ValidateSchemaData(ByVal SchemaData As SensorSchemaData) As Boolean
    Public MustOverride Function Clone() As Sensor
    Public MustOverride Function ClonePartial(ByVal StartDate As DateTime, ByVal EndDate As DateTime) As Sensor

    Public Sub New()
        ' Each instance gets a fresh GUID as its key. The Friend setter lets code in this assembly
        ' give a key back to an existing sensor.
        mKey = Guid.NewGuid().ToString()
    End Sub

    'Every sensor should have a unique identifer in the system
    Public Property Key As String
        Get
            Return mKey
        End Get
        Friend Set(value As String)
            mKey = value
        End Set
    End Property
    Public ReadOnly Property FullPath As String
        Get
            ' Station must be set before this is read. The path is the station path, then ";",
            ' then the description.
            Return mStation.FullPath & ";" & Description
        End Get
    End Property

    'This property contains the Station which owns the sensor
    Private mStation As Station
    Public Property Station As Station
        Get
            Return mStation
        End Get
        Friend Set(ByVal value As Station)
            mStation = value
        End Set
    End Property
    'This property contains the sensors category
    Public Property Category As SensorCategoryEnum
        Get
            Return mCategory
        End Get
        Set(ByVal value As SensorCategoryEnum)
            mCategory = value
        End Set
    End Property
    'This property contains the sensors unit
    Public Property Unit As SensorUnitEnum
        Get
            Return mUnit
        End Get
        Set(ByVal value As SensorUnitEnum)
            mUnit = value
        End Set
    End Property
    'This variable contains the sensors values
    Private mValues() As Single
    Public Property Values() As Single()
        Get
            Return mValues
        End Get
        Set(ByVal value() As Single)
            mValues = value
        End Set
    End Property
    'This fucntion returns the indexed date
    Default Public ReadOnly Property Dates(ByVal index As Integer) As DateTime
        Get
            ' The index is converted to Double before it is multiplied. With a 3600 s step, the
            ' first time 00:00 and index 3, the result is 03:00.
            Return mFirstTime.AddSeconds(CDbl(index) * TimeStep)
        End Get
    End Property
    'This property returns the number of values
    Public ReadOnly Property NumberOfValues As Integer
        Get
            ' This throws when mValues is Nothing, while Count returns 0 in that case.
            Return mValues.Count
        End Get
    End Property
    Public Function PointsForBindingList() As BindingList(Of Point)
        'This method uses to bind data to chart
        Dim lp As New BindingList(Of Point)
        ' Computed sensors run Compute before mValues is read, so the chart gets the result of
        ' that call.
        If Type = BraviNo.SensorTypeEnum.Computed Then
            Dim cs As ComputedSensor = CType(Me, ComputedSensor)
            cs.Compute()
        End If
        If mValues Is Nothing Then Return lp
        For i As Integer = 0 To mValues.Count - 1
            Dim p As New Point(Dates(i), mValues(i))
            lp.Add(p)
        Next
        Return lp
    End Function
    'This variable contains the first date of the time series
    Public mFirstTime As DateTime
    'This virtual property returns the first time
    Public Overridable Property FirstTime As DateTime
        Get
            Return mFirstTime
        End Get
        Set(value As DateTime)
            mFirstTime = value
        End Set
    End Property
    Public Property InterpolationMode As SensorInterpolationModeEnum
        Get
            Return mInterpolationMode
        End Get
        Set(value As SensorInterpolationModeEnum)
            mInterpolationMode = value
        End Set
    End Property

    'This function gives the value of the sensor for a given date
    'interpolate linear to the next value
    Public ReadOnly Property interpolate(ByVal D As DateTime) As Single
        Get
            If mValues Is Nothing Then
                Return 0
            End If
            If mValues.Count = 0 Then Return 0
            ' Dates outside the first and last sample give 0, not the nearest value.
            If D.Ticks < mFirstTime.Ticks Then Return 0
            If D.Ticks > LastTime.Ticks Then Return 0
            Select Case InterpolationMode
                Case SensorInterpolationModeEnum.ConstantBefore
                    Dim i1 As Integer
                    ' ConstantBefore takes the sample at or after D, and ConstantAfter takes the
                    ' sample at or before D. With the first time 00:00, a 3600 s step and D =
                    ' 01:30, indexhigh gives 2 (02:00) and indexlow gives 1 (01:00).
                    i1 = indexhigh(D)
                    Return mValues(i1)
                Case SensorInterpolationModeEnum.ConstantAfter
                    Dim i0 As Integer = 0
                    i0 = indexlow(D)
                    Return mValues(i0)
                Case SensorInterpolationModeEnum.Linear
                    ' On a sample time the stored value is returned. This also keeps i0 + 1 from
                    ' being read when D equals LastTime.
                    If isNoInterpolate(D) Then Return mValues(indexlow(D)) 'If a value is ask for a date already existed no interpolation to be done
                    'in other case interpolate linear (default)
                    Dim i0 As Integer = indexlow(D)
                    Dim i1 As Integer = i0 + 1
                    Dim v0 As Single = mValues(i0)
                    Dim v1 As Single = mValues(i1)
                    Dim D0 As DateTime = mFirstTime.AddSeconds(TimeStep * i0)
                    Dim deltaS As UInteger = D.Subtract(D0).TotalSeconds
                    ' With v0 = 10, v1 = 20, a 3600 s step and D 900 s after D0, the result is 10
                    ' + 0.25 * 10 = 12.5.
                    Dim res As Single = v0 + (deltaS / TimeStep) * (v1 - v0)
                    Return res
            End Select
        End Get
    End Property
    'This property contains the description of the sensor
    Public Property Description As String
        Get
            Return mDescription
        End Get
        Set(value As String)
            mDescription = value
        End Set
    End Property
    'This property returns the last time
    Public Overridable ReadOnly Property LastTime As DateTime
        Get
            ' With no values this returns DateTime.MinValue.
            If mValues Is Nothing Then Return Nothing
            Return mFirstTime.AddSeconds(CLng(mValues.Count - 1) * TimeStep)
        End Get
    End Property
    Public Property Values(ByVal index As Integer) As Single
        Get
            If mValues Is Nothing Then Return 0
            Return mValues(index)
        End Get
        Set(value As Single)
            mValues(index) = value
        End Set
    End Property
    ''' <summary>
    ''' The interpolationmode argument is not read. interpolate always uses the InterpolationMode
    ''' property.
    ''' </summary>
    Public ReadOnly Property Values(ByVal time As DateTime, Optional ByVal interpolationmode As SensorInterpolationModeEnum = SensorInterpolationModeEnum.Linear) As Single
        Get
            Return Me.interpolate(time)
        End Get
    End Property
    'This function returns the indexed date
    Public ReadOnly Property Time(ByVal index As Integer) As DateTime
        Get
            Return mFirstTime.AddSeconds(TimeStep * index)
        End Get
    End Property
    'This sub creates a new array for a input number of values
    Public Sub init(ByVal NumberOfValues As Integer)
        ' init(0) still makes one element, so Count is 1 afterwards, not 0. Clear and AddOrReplace
        ' rely on this.
        If NumberOfValues = 0 Then
            ReDim mValues(0)
        Else
            ReDim mValues(NumberOfValues - 1)
        End If
    End Sub
    Public Sub init(ByVal numberOfValues As Integer, ByVal timestep As Integer, ByVal firstTime As DateTime)
        init(numberOfValues)
        Me.TimeStep = timestep
        Me.FirstTime = firstTime
    End Sub
    Private ReadOnly Property isNoInterpolate(ByVal D As DateTime) As Boolean
        Get
            ' The offset is rounded to whole seconds, so a date less than half a second off a
            ' sample time counts as on it.
            Dim deltaS As UInteger = D.Subtract(mFirstTime).TotalSeconds
            If deltaS Mod TimeStep = 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Friend ReadOnly Property indexlow(ByVal D As DateTime) As Integer
        Get
            If mValues Is Nothing Then Return 0
            If D.Ticks < mFirstTime.Ticks Then Return 0

            If D.Ticks > LastTime.Ticks Then Return mValues.Length - 1
            Dim e As Integer
            Dim deltasec As Single = D.Subtract(mFirstTime).TotalSeconds
            If isNoInterpolate(D) Then
                e = deltasec / TimeStep
            Else
                ' Between samples the lower index is the ceiling minus one. With a 3600 s step and
                ' 5400 s from the start, Ceiling(1.5) - 1 = 1.
                e = Math.Ceiling(deltasec / TimeStep) - 1
            End If

            Return e
        End Get
    End Property
    Friend ReadOnly Property indexhigh(ByVal D As DateTime) As Integer
        Get
            If mValues Is Nothing Then Return 0
            If D.Ticks < mFirstTime.Ticks Then Return 0

            If D.Ticks > LastTime.Ticks Then
                Return mValues.Length - 1
            End If
            If isNoInterpolate(D) Then
                Return indexlow(D)
            End If
            Dim i0 As Integer = indexlow(D)
            ' The upper neighbour is clamped so it never goes past the last index.
            Dim i1 As Integer = Math.Min(i0 + 1, mValues.Length - 1)
            Return i1
        End Get
    End Property
    'This property returns the sum of values
    Public ReadOnly Property SumValues As Single
        Get
            If mValues Is Nothing Then
                Return 0
            Else
                Return mValues.Sum
            End If
        End Get
    End Property
    'This sub multiplies all the values of the sensor variable by the input value
    Public Sub MultiplyYValues(ByVal Val As Single)
        For i As Integer = 0 To mValues.Count - 1
            mValues(i) *= Val
        Next
    End Sub
    'This sub adds to all the values by the input value
    Public Sub AddToYValues(ByVal Val As Single)
        For i As Integer = 0 To mValues.Count - 1
            mValues(i) += Val
        Next
    End Sub
    'This property returns the average of all values
    Public ReadOnly Property MeanValue As Single
        Get
            If mValues Is Nothing Then
                Return 0
            Else
                Return mValues.Average
            End If
        End Get
    End Property
    'This function returns the mean value between two dates
    Public ReadOnly Property MeanValue(ByVal DateStart As DateTime, ByVal DateEnd As DateTime) As Single
        Get
            Dim duration As Double = DateEnd.Subtract(DateStart).TotalSeconds
            ' There are three cases: a span shorter than one step, exactly one step, and a span
            ' longer than a step, which is integrated with trapezes.
            If duration < TimeStep Then 'If both dates are between the same timestep
                ' Both ends lie in the same step. A linear segment has its mean at the midpoint,
                ' so one interpolation is enough.
                If indexhigh(DateStart) = indexhigh(DateEnd) Then
                    'If the dates are in the same timestep
                    Return interpolate(DateStart.AddSeconds(duration / 2))
                Else 'If the two dates are on two different thimestep
                    'We can calculate the values by interpolating the date and mean intensity (proportional to duration of date inside the timestep)
                    Dim seconds1 As Double = Me.Dates(indexhigh(DateStart)).Subtract(DateStart).TotalSeconds 'is not uniq, it shares between two timestep
                    ' The span is split at the sample time between the two ends, and each side is
                    ' weighted by its seconds. With a 3600 s step, a start at 3000 s and an end at
                    ' 4800 s, the split is at 3600 s, giving (v1 * 600 + v2 * 1200) / 1800.
                    Dim seconds2 As Double = duration - seconds1
                    Dim v1 As Single = interpolate(DateStart.AddSeconds(1))
                    Dim v2 As Single = interpolate(DateEnd)
                    Return (v1 * seconds1 + v2 * seconds2) / duration
                End If
            ElseIf duration = TimeStep Then
                ' A span of exactly one step returns the value at its start, not an average.
                Return interpolate(DateStart)
            Else
                If mValues Is Nothing Then Return 0
                If mValues.Count = 1 Then Return mValues(0)
                Dim sumArea As Single = 0
                Dim sumSeconds As Integer = 0
                Dim i0 As Integer = indexlow(DateStart)
                Dim D0 As DateTime = Dates(i0)
                Dim i1 As Integer = indexlow(DateEnd)
                Dim D1 As DateTime = Dates(i1)
                'Compute the area under the graph
                'Add the area under the first trapeze
                If isNoInterpolate(DateStart) = False Then
                    sumSeconds += CInt(D0.Subtract(DateStart).TotalSeconds)
                    sumArea += 0.5 * (Values(i0) + Values(DateStart, SensorInterpolationModeEnum.Linear)) * sumSeconds
                End If
                'Add the ara of the complete tranpezes inside the interval
                sumSeconds += D1.Subtract(D0).TotalSeconds
                For i As Integer = i0 To i1 - 1
                    ' Each full step adds TimeStep times the mean of its two ends. With values 10
                    ' and 20 and a 3600 s step, that adds 54000.
                    sumArea += (TimeStep * 0.5 * (Values(i) + Values(i + 1)))
                Next
                'Add the area of the last trapeze
                If isNoInterpolate(DateEnd) = False Then
                    Dim eseconds As Integer = DateEnd.Subtract(D1).TotalSeconds
                    sumSeconds += eseconds
                    sumArea += (0.5 * (Values(DateEnd, SensorInterpolationModeEnum.Linear) + Values(i1))) * eseconds
                End If

                ' The mean is the area under the series divided by the seconds counted.
                Return sumArea / sumSeconds
            End If
        End Get
    End Property
    'This property returns the maximum of values, or 0 when there are none
    Public ReadOnly Property MaxValue As Single
        Get
            If mValues Is Nothing OrElse mValues.Count = 0 Then Return 0
            Return mValues.Max
        End Get
    End Property
    'This property returns the minimum of values, or 0 when there are none
    Public ReadOnly Property MinValue As Single
        Get
            If mValues Is Nothing OrElse mValues.Count = 0 Then Return 0
            Return mValues.Min
        End Get
    End Property
    'This property returns the date of the maximum value
    Public ReadOnly Property DateOfMaxValue As DateTime
        Get
            ' The strict comparison keeps the first of equal maxima. If no value is above -999999,
            ' the result stays FirstTime.
            Dim vMax As Single = -999999
            Dim dMax As DateTime = Me.FirstTime
            For i As Integer = 0 To mValues.Count - 1
                If mValues(i) > vMax Then
                    vMax = mValues(i)
                    dMax = Me.Dates(i)
                End If
            Next
            Return dMax
        End Get
    End Property
    'This property returns the date of the minimum value
    Public ReadOnly Property DateOfMinValue As DateTime
        Get
            Dim vMin As Single = 999999
            Dim dMin As DateTime = Me.FirstTime
            For i As Integer = 0 To mValues.Count - 1
                If mValues(i) < vMin Then
                    vMin = mValues(i)
                    dMin = Me.Dates(i)
                End If
            Next
            Return dMin
        End Get
    End Property
    'This property returns the minimum of values
    Public ReadOnly Property MinValue(ByVal DateStart As DateTime, ByVal DateEnd As DateTime) As Single
        Get
            If mValues.Count = 0 Then Return 0
            If mValues.Count = 1 Then Return mValues(0)
            ' The interpolated values at both ends are included, so an end that falls between
            ' samples also counts toward the minimum.
            Dim minOfIntervals As Single = Values(DateStart, SensorInterpolationModeEnum.Linear)
            Dim i0 As Integer = indexhigh(DateStart)
            Dim i1 As Integer = indexlow(DateEnd)
            For i As Integer = i0 To i1
                If Values(i) < minOfIntervals Then minOfIntervals = Values(i)
            Next
            If Values(DateEnd, SensorInterpolationModeEnum.Linear) < minOfIntervals Then minOfIntervals = Values(DateEnd, SensorInterpolationModeEnum.Linear)
            Return minOfIntervals
        End Get
    End Property
    'This property returns the max of values
    Public ReadOnly Property MaxValue(ByVal DateStart As DateTime, ByVal DateEnd As DateTime) As Single
        Get
            If mValues.Count = 0 Then Return 0
            If mValues.Count = 1 Then Return mValues(0)
            Dim maxOfIntervals As Single = Values(DateStart, SensorInterpolationModeEnum.Linear)
            Dim i0 As Integer = indexhigh(DateStart)
            Dim i1 As Integer = indexlow(DateEnd)
            For i As Integer = i0 To i1
                If Values(i) > maxOfIntervals Then maxOfIntervals = Values(i)
            Next
            If Values(DateEnd, SensorInterpolationModeEnum.Linear) > maxOfIntervals Then maxOfIntervals = Values(DateEnd, SensorInterpolationModeEnum.Linear)
            Return maxOfIntervals
        End Get
    End Property
    'This property returns the events for input threshold
    Public ReadOnly Property CountEvents(ByVal Threshold As Single) As Single
        Get
            Dim bln As Boolean = False
            Dim events As Single = 0
            ' This counts upward crossings. An event starts when a value reaches the threshold
            ' after a value below it, or at the first value. With values 1, 5, 6, 2, 7 and
            ' threshold 5, the result is 2.
            For Each v As Single In mValues
                If v >= Threshold And bln = False Then
                    events += 1
                    bln = True
                ElseIf v < Threshold Then
                    bln = False
                End If
            Next
            Return events
        End Get
    End Property
    'This property returns the number of values
    Public ReadOnly Property Count() As Integer
        Get
            If mValues Is Nothing Then Return 0
            Return mValues.Count
        End Get
    End Property
    Public ReadOnly Property FirstValue() As Single
        Get
            If Count > 0 Then Return mValues(0)
            Return 0
        End Get
    End Property
    Public ReadOnly Property LastValue() As Single
        Get
            If Count > 0 Then Return mValues(Count - 1)
            Return 0
        End Get
    End Property

    'This sb keeps only the values in the range defined by dates
    Public Sub Clean(ByVal fromDate As DateTime, ByVal toDate As DateTime)

        ' A first time before the year 1900, including an unset DateTime, leaves the series
        ' unchanged.
        If mFirstTime.Year < 1900 Then Exit Sub
        'Calculate the new first and last date
        If fromDate.Ticks < mFirstTime.Ticks Then fromDate = FirstTime
        If toDate.Ticks > LastTime.Ticks Then toDate = LastTime
        Dim i0 As Integer = indexlow(fromDate)
        Dim i1 As Integer = indexlow(toDate)
        'Test if the first date is just before the date time step
        Dim d0 As DateTime = Dates(i0)
        fromDate = d0
        If d0.Subtract(fromDate).TotalSeconds < -2 Then 'If the start date is just before the timestep
            Values = Nothing
            FirstTime = Nothing
        Else
            ' This keeps indices i0 to i1 inclusive. With i0 = 2 and i1 = 5, four values remain
            ' and the first time moves to Dates(2).
            Dim newNumberOfValues As Integer = i1 - i0 + 1
            Dim vals(newNumberOfValues - 1) As Single
            For i As Integer = i0 To i1
                vals(i - i0) = mValues(i)
            Next
            init(newNumberOfValues)
            FirstTime = d0
            For i As Integer = 0 To newNumberOfValues - 1
                mValues(i) = vals(i)
            Next
            vals = Nothing
        End If
    End Sub
    Public Sub SortByValue()
        Dim newList As New List(Of Single)
        For i As Integer = 0 To mValues.Count - 1
            newList.Add(mValues(i))
        Next
        ' Values are sorted ascending in place. Dates are still computed by index, so each value
        ' no longer keeps its own time.
        newList.Sort()
        For i As Integer = 0 To mValues.Count - 1
            mValues(i) = newList(i)
        Next
    End Sub
    'This sub supress the values appearing in a set of values passed like a string
    Public Sub CleanBadValues(ByVal BadValues As String)
        ' BadValues is a "/"-separated list such as "-9999/NaN". Text that CSng cannot convert
        ' throws.
        Dim arrayOfStrBadValues() As String = Split(BadValues, "/")
        If mValues Is Nothing Then Exit Sub

        ' A matching value is replaced by the value just before it, already cleaned. The first
        ' value has none before it.
        For i As Integer = 1 To mValues.Count - 1
            ' A series with only one value is left as it is.
            If mValues.Length <= 1 Then Exit Sub
            Dim v As Single = mValues(i)
            For k As Integer = 0 To arrayOfStrBadValues.Length - 1
                Dim bv As Single
                If arrayOfStrBadValues(k) = "NaN" Then
                    bv = Single.NaN
                ElseIf arrayOfStrBadValues(k) = "Non Numérique" Then
                    bv = Single.NaN
                Else
                    bv = CSng(arrayOfStrBadValues(k))
                End If
                Dim vstr As String = v.ToString()
                ' NaN never equals anything, so a NaN bad value matches through IsNaN, whatever the
                ' culture's text for NaN.
                If vstr.Contains("Non") Then
                    mValues(i) = mValues(i - 1)
                ElseIf v = bv OrElse (Single.IsNaN(v) AndAlso Single.IsNaN(bv)) Then
                    mValues(i) = mValues(i - 1)
                End If
            Next
        Next
    End Sub
    'This method uses to fill sensor.value with list of points defining by Date and value
    Public Sub FillSensorConstantTimeStep(ByVal listOfPoints As List(Of Point), ByVal timestep As Integer)
        ' listOfPoints must not be empty and must be ordered by time. The series starts as one
        ' slot at the first date and grows through AddOrReplace.
        Dim firstDate As Date = listOfPoints(0).Time
        init(1, timestep, firstDate)
        Dim callerMode As SensorInterpolationModeEnum = InterpolationMode
        InterpolationMode = SensorInterpolationModeEnum.Linear
        For i = 0 To listOfPoints.Count - 1
            AddOrReplace(listOfPoints(i).Time, listOfPoints(i).Value)
        Next
        ' The caller's interpolation mode is restored after the fill.
        InterpolationMode = callerMode
    End Sub
    'This method uses to calibrate to match with antoher time step
    Public Sub ModifySensorWithOtherConstantTimeStep(ByVal NewFirstTime As DateTime, ByVal NewTimeStep As Integer)

        ' The count is every step from NewFirstTime up to LastTime. With 10 h and an 1800 s step,
        ' that gives 21 values.
        Dim numberNewVals As Integer = Math.Floor(LastTime.Subtract(NewFirstTime).TotalSeconds / NewTimeStep) + 1
        Dim value(numberNewVals - 1) As Single
        For i As Integer = 0 To numberNewVals - 1
            value(i) = Values(NewFirstTime.AddSeconds(i * NewTimeStep))
        Next
        ' The new values are read before init and before TimeStep changes, because interpolate
        ' uses the old step and the old array.
        init(0)
        Values = value
        TimeStep = NewTimeStep
        FirstTime = NewFirstTime
    End Sub

    'This function uses to define the timeStep from List of points
    Public Function DefineTimeStep(ByVal ListOfPoints As List(Of Point)) As Integer
        Dim listOfTimeStep As New List(Of Integer)
        For i As Integer = 0 To ListOfPoints.Count - 2
            Dim stepSeconds As Integer = ListOfPoints(i + 1).Time.Subtract(ListOfPoints(i).Time).TotalSeconds
            listOfTimeStep.Add(stepSeconds)
        Next
        listOfTimeStep.Sort()
        ' This returns the median gap in seconds, so a few irregular gaps do not set the step.
        ' Gaps of 60, 60 and 3600 sort to index (4 - 2) / 2 = 1, which is 60. At least two points
        ' are needed.
        Return listOfTimeStep.Item((ListOfPoints.Count - 2) / 2)
    End Function

    'This method defines the new begin Date for the sensor
    Public Function DefineNewFirstDate(ByVal othersensor As Sensor) As DateTime
        Dim newFirstDate As DateTime
        Dim otherTimeStep As Integer = othersensor.TimeStep
        ' For another step of one day or more, this keeps its own date and takes the other
        ' sensor's time of day. Otherwise it keeps its own date and hour and takes the other
        ' sensor's minute and second.
        If otherTimeStep >= 3600 * 24 Then
            newFirstDate = New DateTime(FirstTime.Year, FirstTime.Month, FirstTime.Day, othersensor.FirstTime.Hour, othersensor.FirstTime.Minute, othersensor.FirstTime.Second)
        Else
            newFirstDate = New DateTime(FirstTime.Year, FirstTime.Month, FirstTime.Day, FirstTime.Hour, othersensor.FirstTime.Minute, othersensor.FirstTime.Second)
        End If
        Return newFirstDate
    End Function

    Public Sub Clear()
        init(0)
    End Sub
    Public Sub Paste()
        If My.Computer.Clipboard.ContainsText() Then

            ' Retrieve the text from the Clipboard.
            Dim Text_Paste As String = My.Computer.Clipboard.GetText()
            ' Lines are split on CR. Each line is a date and a value separated by a comma or tab.
            ' TimeStep comes from the gap between the first two rows.
            Dim Sep_Ligne As String() = Text_Paste.Split(vbCr)
            Dim Separators() As Char = {",", vbTab, Nothing}
            ' There is one slot per line. A line that does not parse leaves its slot at 0.
            init(Sep_Ligne.GetLength(0))
            For l = 0 To Sep_Ligne.GetLength(0) - 1
                Dim Tempo As String() = Sep_Ligne(l).Split(Separators)

                If Tempo.GetLength(0) < 2 Then

                Else
                    Dim val1 As Single
                    Dim val2 As Date

                    If Date.TryParse(Tempo(0), val2) Then

                        If Single.TryParse(Tempo(1), val1) Then
                            mValues(l) = val1
                        End If
                        If l = 0 Then mFirstTime = val2

                        If l = 1 Then Me.TimeStep = val2.Subtract(mFirstTime).TotalSeconds
                    End If
                End If
            Next

        End If

    End Sub
    Public Sub PasteVariableTimeStep()
        If My.Computer.Clipboard.ContainsText() Then

            ' Retrieve the text from the Clipboard.
            Dim Text_Paste As String = My.Computer.Clipboard.GetText()
            Dim Sep_Ligne As String() = Text_Paste.Split(vbCr)
            Dim Separators() As Char = {",", vbTab, Nothing}
            Dim lP As New List(Of Point)
            For l = 0 To Sep_Ligne.GetLength(0) - 1
                Dim Tempo As String() = Sep_Ligne(l).Split(Separators)

                If Tempo.GetLength(0) < 2 Then

                Else
                    Dim val1 As Single
                    Dim val2 As Date

                    If Date.TryParse(Tempo(0), val2) Then
                        ' Dates with milliseconds are rejected rather than rounded.
                        If val2.Millisecond <> 0 Then Throw New Exception("Milliseconds are created when paste from Excel!")
                        If Single.TryParse(Tempo(1), val1) Then
                            Dim pt As New Point(val2, val1)
                            lP.Add(pt)
                        End If
                        If l = 0 Then mFirstTime = val2

                    End If
                End If
            Next
            FirstTime = mFirstTime
            Dim detectedTimeStep As Integer = DefineTimeStep(lP)
            FillSensorConstantTimeStep(lP, detectedTimeStep)
            lP.Clear()
        End If
    End Sub
    'ajoute une valeur dans la ligne temporelle à la Data
    Public Sub AddOrReplace(ByVal Time As DateTime, ByVal Value As Single)

        If Values Is Nothing Then
            FirstTime = Time
            init(0)
        End If
        'if with add then change the firsttime......
        If Time.Subtract(FirstTime).TotalSeconds < -0.8F Then

            Dim oldFirstTime As DateTime = FirstTime

            Dim bufvals(mValues.Count - 1) As Single
            For i As Integer = 0 To mValues.Count - 1
                bufvals(i) = mValues(i)
            Next
            ' With a first time of 03:00, a last time of 05:00, a 3600 s step and a new time of
            ' 01:00, num = 5 and numAdd = 2. The result is [Value, 0, old0, old1, old2], so gaps
            ' at the start are filled with 0.
            Dim num As Integer = LastTime.Subtract(Time).TotalSeconds / TimeStep + 1
            Dim numAdd As Integer = FirstTime.Subtract(Time).TotalSeconds / TimeStep
            init(num, TimeStep, Time)
            mValues(0) = Value
            For i As Integer = 1 To numAdd - 1
                mValues(i) = 0
            Next

            For i = numAdd To num - 1
                mValues(i) = bufvals(i - numAdd)
            Next
            bufvals = Nothing

        ElseIf Time.Subtract(LastTime).TotalSeconds <= 0.99F Then
            Dim index As Integer = indexlow(Time)
            Values(index) = Value
        Else
            If FirstTime.Ticks = 0 Then FirstTime = Time
            Dim Old_Num As Integer = NumberOfValues
            ' Missing steps at the end are filled by straight-line interpolation. From a last
            ' value of 10 to a new value of 40 three steps later, the slots get 20, 30 and 40.
            Dim numSteps As Integer = Time.Subtract(LastTime).TotalSeconds / TimeStep
            If numSteps = 0 Then Exit Sub 'It it is the same time, exit the sub
            If numSteps = 1 Then
                ReDim Preserve mValues(mValues.Count)
                mValues(Old_Num) = Value
            Else
                ReDim Preserve mValues(Old_Num - 1 + numSteps)
                For k = Old_Num To Old_Num + numSteps - 1
                    'create missing values between two points of time
                    Dim alpha As Single = (k - Old_Num + 1) / numSteps
                    mValues(k) = mValues(Old_Num - 1) + (Value - mValues(Old_Num - 1)) * alpha
                Next
            End If

        End If

    End Sub

    'This sub corrects bad values by smoothing by moving
    Public Sub CorrectBadValuesBySmoothByMoving(ByVal NumberOfValuesForSmoothing As Integer)
        ' An even window is reduced by one, so 4 becomes 3. A window below 3, or one not smaller
        ' than Count, does nothing.
        If NumberOfValuesForSmoothing Mod 2 = 0 Then NumberOfValuesForSmoothing -= 1
        If NumberOfValuesForSmoothing < 3 Then Exit Sub
        If Count <= NumberOfValuesForSmoothing Then Exit Sub
        Dim NumberOfValuesBefore As Integer = Math.Ceiling(NumberOfValuesForSmoothing / 2) - 1
        ' This is the radius around the centre that is left out of the statistics. For windows of
        ' 3 and 5 it is 0, so only the centre is skipped. For a window of 7 it is 1.
        Dim NumberOfValuesNoCalcul As Integer = Math.Ceiling(NumberOfValuesForSmoothing / 6) - 1

        'Init
        For i As Integer = NumberOfValuesBefore To Count - 1 - NumberOfValuesBefore
            Dim sumMean As Single = 0
            Dim counterncalc As Integer = 0
            Dim minInt As Single = 1000000.0F
            Dim maxInt As Single = -1000000.0F
            For k = i - NumberOfValuesBefore To i + NumberOfValuesBefore
                If k >= i - NumberOfValuesNoCalcul And k <= i + NumberOfValuesNoCalcul Then
                    'do nothing to skip value
                Else
                    sumMean += Values(k)
                    counterncalc += 1
                    If Values(k) < minInt Then minInt = Values(k)
                    If Values(k) > maxInt Then maxInt = Values(k)
                End If
            Next
            sumMean /= counterncalc
            Dim SmoothAmplitude As Single = maxInt - minInt

            ' The centre is replaced by the mean of the outer window when it lies more than half
            ' the outer range above the maximum or below the minimum. Values are changed in place,
            ' so later windows see the values already corrected.
            If Values(i) - maxInt > 0.5 * SmoothAmplitude Then Values(i) = sumMean
            If minInt - Values(i) > 0.5 * SmoothAmplitude Then Values(i) = sumMean
        Next
    End Sub
    'This sub smooth the sensor by moving average
    Public Sub SmoothByMovingAverage(ByVal NumberOfValuesForSmoothing As Integer)

        If NumberOfValuesForSmoothing Mod 2 = 0 Then NumberOfValuesForSmoothing -= 1
        If NumberOfValuesForSmoothing < 3 Then Exit Sub
        If Values.Count <= NumberOfValuesForSmoothing Then Exit Sub
        Dim NumberOfValuesBefore As Integer = Math.Ceiling(NumberOfValuesForSmoothing / 2) - 1

        'Init
        Dim i0 As Integer = NumberOfValuesBefore
        Dim i1 As Integer = Count - 1 - NumberOfValuesBefore
        ' The original first and last values are saved before any slot changes. Edge slots use
        ' part of a window plus these values.
        Dim firstVal As Single = Values(0)
        Dim lastVal As Single = Values(Count - 1)
        For i As Integer = 0 To i0 - 1
            Dim sumMean As Single = 0
            Dim counter As Single = 0
            For k As Integer = 0 To NumberOfValuesForSmoothing - 1 'count from the last
                If k - i < NumberOfValuesBefore Then Continue For
                sumMean += Values(k - i - NumberOfValuesBefore)
                counter += 1
            Next
            Values(i) = (sumMean + firstVal) / (counter + 1)
        Next

        ' Values are changed in place, so each window includes values that are already smoothed.
        ' With a window of 3, each slot becomes the mean of i - 1, i and i + 1.
        For i As Integer = i0 To i1
            Dim sumMean As Single = 0
            For k As Integer = i - NumberOfValuesBefore To i + NumberOfValuesBefore
                sumMean += Values(k)
            Next
            Values(i) = sumMean / NumberOfValuesForSmoothing
        Next
        For i As Integer = i1 + 1 To Count - 1
            Dim sumMean As Single = 0
            Dim counter As Single = 0
            For k As Integer = 0 To NumberOfValuesForSmoothing - 1
                If Values.Count - 1 - NumberOfValuesBefore + k < Values.Count Then
                    sumMean += Values(Count - 1 - NumberOfValuesBefore + k)
                    counter += 1
                Else

                End If
            Next
            Values(i) = (sumMean + lastVal) / (counter + 1)
        Next
    End Sub
End Class
