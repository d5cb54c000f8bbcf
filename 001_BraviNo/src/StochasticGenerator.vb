' Generates synthetic climate scenarios by copying a source dataset and refilling every sensor
' with hourly values resampled from randomly chosen reference periods, adjusted by per-station
' daily corrections read from text files; a second routine makes a run of yearly copies of the
' same source. Callers set the database, the group and dataset names, the date ranges and the
' counts through the properties, then call a generator. Each generator resolves the group, hands
' it to DM, and relies on DM.ImportDSToGroup appending the new copy as the last dataset of that
' group. Failures are reported both in a message box and as the returned string.
Option Strict On
Option Explicit On

Imports System.IO
Imports CommonTools

Public Class StochasticGenerator

    ''' <summary>
    ''' Shared by both generators: each one sets its Group before importing, and the yearly routine
    ''' also sets its DateStart and DateEnd for every year.
    ''' </summary>
    Public DM As New DataManager

    ''' <summary>
    ''' First day of the generated scenario; the day list runs from here to DateEnd, both ends
    ''' included.
    ''' </summary>
    Private _DateStart As Date = #1/1/1900#
    Public Property DateStart() As Date
        Get
            Return _DateStart
        End Get
        Set(ByVal Value As Date)
            _DateStart = Value
        End Set
    End Property

    Private _DateEnd As Date = #1/1/1900#
    Public Property DateEnd() As Date
        Get
            Return _DateEnd
        End Get
        Set(ByVal Value As Date)
            _DateEnd = Value
        End Set
    End Property

    ''' <summary>
    ''' Base of the reference period: its year is the lowest year that can be drawn, its month
    ''' anchors the month shift, and its day is replaced by the drawn day.
    ''' </summary>
    Private _DateStartRef As Date = #1/1/1900#
    Public Property DateStartRef() As Date
        Get
            Return _DateStartRef
        End Get
        Set(ByVal Value As Date)
            _DateStartRef = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the year is read: it caps the random year offset, so reference years 1990 to 2000 give
    ''' offsets 0 to 10.
    ''' </summary>
    Private _DateEndRef As Date = #12/31/1900#
    Public Property DateEndRef() As Date
        Get
            Return _DateEndRef
        End Get
        Set(ByVal Value As Date)
            _DateEndRef = Value
        End Set
    End Property

    Private _BD As DataBase
    Public Property BD() As DataBase
        Get
            Return _BD
        End Get
        Set(ByVal Value As DataBase)
            _BD = Value
        End Set
    End Property


    Private _GrName As String = ""
    Public Property GrName() As String
        Get
            Return _GrName
        End Get
        Set(ByVal Value As String)
            _GrName = Value
        End Set
    End Property

    Private _DSName As String = ""
    Public Property DSName() As String
        Get
            Return _DSName
        End Get
        Set(ByVal Value As String)
            _DSName = Value
        End Set
    End Property

    ''' <summary>
    ''' Folder holding one tab-separated correction file per station, named after the station with a
    ''' .txt extension.
    ''' </summary>
    Private _FolderName As String = "C:\"
    Public Property FolderName() As String
        Get
            Return _FolderName
        End Get
        Set(ByVal Value As String)
            _FolderName = Value
        End Set
    End Property

    ''' <summary>
    ''' Length of each block of consecutive days taken from one random reference draw; must be
    ''' positive, since zero makes I Mod NumCorDays throw and the run ends in the outer Catch.
    ''' </summary>
    Private _NumCorDays As Integer = 0
    Public Property NumCorDays() As Integer
        Get
            Return _NumCorDays
        End Get
        Set(ByVal Value As Integer)
            _NumCorDays = Value
        End Set
    End Property

    ''' <summary>
    ''' Width of the window of months around the scenario month from which reference months are
    ''' drawn; the generator centres it on the scenario month.
    ''' </summary>
    Private _NumCorMonth As Integer = 0
    Public Property NumCorMonth() As Integer
        Get
            Return _NumCorMonth
        End Get
        Set(ByVal Value As Integer)
            _NumCorMonth = Value
        End Set
    End Property

    Private _NumScenario As Integer = 0
    Public Property NumScenario() As Integer
        Get
            Return _NumScenario
        End Get
        Set(ByVal Value As Integer)
            _NumScenario = Value
        End Set
    End Property

    Private _ScenarioName As String = ""
    Public Property ScenarioName() As String
        Get
            Return _ScenarioName
        End Get
        Set(ByVal Value As String)
            _ScenarioName = Value
        End Set
    End Property


    ''' <summary>
    ''' For each scenario, imports a fresh copy of the source, clears its sensors, maps each
    ''' scenario day to a reference day, then fills every sensor hourly from the matching source
    ''' sensor at the reference time. Returns "fertig!" on success or an error text; the Finally
    ''' closes the source dataset and the progress form on every path, the early return inside the
    ''' loop included.
    ''' </summary>
    Public Function Climate_Generetor_Stochastic() As Object
        Dim I As Integer
        ' Seeded from the current millisecond, so separate runs draw different reference dates.
        Dim Rnd1 As New Random(Now.Millisecond)

        Dim G As Groupe = _BD.Groups.Find(_GrName)
        If G Is Nothing Then MsgBox("Bad Group name") : Return "Bad Group name"
        DM.Group = G

        Dim D As DataSet = G.DataSets.Find(_DSName)
        If D Is Nothing Then MsgBox("Bad DS name") : Return "Bad DS name"

        Dim FSuivi As New frmSuivi
        Try

            For s = 1 To _NumScenario
                If (FSuivi.cancelled) Then Throw New Exception("Cancelled by user")

                DM.ImportDSToGroup(_BD, D, False, False)
                ' Relies on the import appending its copy, so the group's last dataset is the new
                ' one.
                Dim DS As DataSet = G.DataSets.Item(G.DataSets.Count() - 1)

                If DS.Stations.Count = 0 Then Return "Problem crating new DS"

                DS.Description = (s).ToString & " " & ScenarioName

                'We clear all the series in the new dataset
                For Each Station As Station In DS.Stations
                    ' The copy keeps its stations and sensors but their series are emptied, and
                    ' each series start moves to the scenario start.
                    For Each sen As Sensor In Station.Sensors
                        sen.Clear()
                        sen.FirstTime = _DateStart
                    Next
                Next

                Dim DayList As New List(Of Date)
                Dim CorList As New List(Of Date)

                'On va construire les 2 listes de dates
                Dim ReferenceDate As Date = Nothing
                ' CInt rounds the span to whole days; a span of 9 days gives ten list entries
                ' because the loop includes both ends.
                Dim Days As Integer = CInt(_DateEnd.Subtract(_DateStart).TotalDays)

                For I = 0 To Days

                    Dim CurrentDateinScena As Date = _DateStart.AddDays(I)

                    ' A new reference day is drawn at I = 0 and every NumCorDays days after; in
                    ' between the reference moves on one day at a time, so with NumCorDays = 5,
                    ' days 0-4 follow one draw and days 5-9 the next.
                    If (I Mod _NumCorDays = 0) Then
                        ReferenceDate = _DateStartRef

                        ' The day is drawn from the length of the scenario month, not the
                        ' reference month, so a high day overflows a shorter month: day 31 in a
                        ' 30-day month lands on the 1st of the next month.
                        Dim aDay As Integer = Rnd1.Next(1, DateTime.DaysInMonth(CurrentDateinScena.Year, CurrentDateinScena.Month) + 1)
                        Dim aMonth As Integer = Rnd1.Next(0, _NumCorMonth)
                        ' Centres the month offset: NumCorMonth = 3 gives CInt(1) = 1 and offsets
                        ' -1..+1; NumCorMonth = 4 gives CInt(1.5) = 2 under banker's rounding and
                        ' offsets -2..+1.
                        Dim TMPNumOfCoorMonth As Integer = CInt((_NumCorMonth - 1) / 2)

                        aMonth = aMonth - TMPNumOfCoorMonth
                        Dim aYear As Integer = Rnd1.Next(0, _DateEndRef.Year - _DateStartRef.Year + 1)

                        ' Moves DateStartRef's month to the scenario month plus the offset: with
                        ' DateStartRef in January, a March scenario day and offset -1 add 3 - 1 -
                        ' 1 = 1 month, giving February; negative totals reach back into the
                        ' previous year.
                        ReferenceDate = ReferenceDate.AddMonths(CurrentDateinScena.Month + aMonth - _DateStartRef.Month)
                        ReferenceDate = ReferenceDate.AddYears(aYear)
                        ' Sets the day to aDay by adding the difference, after the year shift.
                        ReferenceDate = ReferenceDate.AddDays(aDay - ReferenceDate.Day)
                    Else
                        ReferenceDate = ReferenceDate.AddDays(1)
                    End If

                    DayList.Add(CurrentDateinScena)
                    CorList.Add(ReferenceDate)

                Next I

                FSuivi.Show()
                Dim nbOfSensors As Integer = 0
                For Each Station As Station In DS.Stations
                    nbOfSensors += Station.Sensors.Count
                Next
                ' The progress maximum is the total sensor count, and the sensor loop below
                ' performs one step per sensor.
                FSuivi.changeState("Creating Scenario " & (s).ToString, 1, nbOfSensors)
                FSuivi.ProgressBar1.Value = 0

                For Each Station As Station In DS.Stations

                    Dim PrecipCor As New List(Of Single)
                    Dim TempeCor As New List(Of Single)

                    Try

                        ' Expected layout: a header line, then tab-separated rows of date
                        ' (dd.MM.yyyy), precipitation factor and temperature offset; CSng parses
                        ' the numbers with the current culture.
                        Using sr As StreamReader = New StreamReader(_FolderName & "\" & Station.Name & ".txt")

                            sr.ReadLine()

                            Dim LN() As String = Nothing
                            For Il = 0 To DayList.Count - 1
                                ' The defaults mean no correction, a factor of 1 and an offset of
                                ' 0, and they stay for every day the file doesn't list.
                                PrecipCor.Add(1.0)
                                TempeCor.Add(0.0)
                                Dim DateCor As Date
                                ' The reader never rewinds, so rows must be in ascending date
                                ' order; rows before the current day are consumed and skipped, and a
                                ' row of a later day waits for that day. The end of the file ends
                                ' the search.
                                Do
                                    If LN Is Nothing Then
                                        If sr.EndOfStream Then Exit Do
                                        LN = Split(sr.ReadLine(), vbTab)
                                    End If
                                    DateCor = Date.ParseExact(LN(0), "dd.MM.yyyy", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat)
                                    Dim diff = DateCor.Subtract(DayList.Item(Il))

                                    If diff.TotalDays = 0 Then
                                        PrecipCor.Item(Il) = CSng(LN(1))
                                        TempeCor.Item(Il) = CSng(LN(2))
                                        Exit Do
                                    End If

                                    ' A later row stops the search and the day keeps its defaults.
                                    If diff.TotalDays > 0 Then Exit Do
                                    LN = Nothing
                                Loop

                            Next Il

                            sr.Close()
                        End Using
                    Catch ex As Exception
                        ' Any read or parse error closes the file and aborts all remaining
                        ' scenarios; the outer Catch shows and returns it.
                        Throw New Exception("'ERROR READING FILE : " & _FolderName & "\" & Station.Name & ".txt'" & vbNewLine & vbNewLine & ex.ToString)
                    End Try

                    For Each Sensor As Sensor In Station.Sensors
                        If (FSuivi.cancelled) Then Throw New Exception("Cancelled by user")
                        FSuivi.ProgressBar1.PerformStep()
                        Application.DoEvents()
                        FSuivi.Refresh()

                        ' The source sensor is matched by station name and sensor description in
                        ' the original dataset D, and its interpolation mode is switched to Linear
                        ' on D itself.
                        Dim SeriesCor As Sensor = D.Stations.Find(Station.Name).Sensors.Find(Sensor.Description)

                        SeriesCor.InterpolationMode = SensorInterpolationModeEnum.Linear

                        For I = 0 To DayList.Count - 1
                            Dim hours As Integer = 0
                            Do
                                ' Reads the source at the reference day plus the hour and writes
                                ' at the scenario day plus the same hour, giving 24 values per day
                                ' whatever the source's own step.
                                Dim v As Single = SeriesCor.Interpolate(CorList.Item(I).AddHours(hours))

                                If PrecipCor.Count * TempeCor.Count > 0 Then
                                    ' Temperature gets the day's offset added and precipitation is
                                    ' multiplied by the day's factor; other categories are copied
                                    ' unchanged.
                                    Select Case Sensor.Category
                                        Case SensorCategoryEnum.Temperature
                                            v += TempeCor.Item(I)
                                        Case SensorCategoryEnum.Precipitation
                                            v *= PrecipCor.Item(I)
                                    End Select
                                End If

                                Sensor.AddOrReplace(DayList.Item(I).AddHours(hours), v)
                                hours += 1
                            Loop Until hours > 23
                        Next I
                    Next

                Next

                ' Each scenario is saved and closed before the next import.
                DS.Update(True)
                DS.Close()

            Next s

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return ex.ToString
        Finally
            D.Close()
            FSuivi.Close()

        End Try

        Return "fertig!"
    End Function

    ''' <summary>
    ''' Makes one copy of the source dataset per year from 1980 to 2012, each limited by DM to a
    ''' two-year window from 1 January of that year, and moves its sensors' start times into the
    ''' current year; returns the count, 33, as text. A copy with no stations returns early and
    ''' keeps the copies already made.
    ''' </summary>
    Public Function BuildAnnualDatasetsFromReferenceDataset() As String

        Dim StartYear As Integer = 1980
        Dim EndYear As Integer = 2012

        Dim G As Groupe = _BD.Groups.Find(_GrName)
        If G Is Nothing Then MsgBox("Bad Group name") : Return "Bad Group name"
        DM.Group = G

        Dim D As DataSet = G.DataSets.Find(_DSName)
        If D Is Nothing Then MsgBox("Bad DS name") : Return "Bad DS name"

        For y As Integer = StartYear To EndYear

            Dim thisDateStart As Date = New Date(y, 1, 1, 0, 0, 0)
            DM.DateStart = thisDateStart
            DM.DateEnd = thisDateStart.AddYears(2)

            DM.ImportDSToGroup(_BD, D, True, False)
            Dim DS As DataSet = G.DataSets.Item(G.DataSets.Count() - 1)

            If DS.Stations.Count = 0 Then Return "Problem crating new DS"

            DS.Description = D.Description & " " & y.ToString

            For Each Station As Station In DS.Stations
                For Each sen As Sensor In Station.Sensors
                    ' Shifts by Now.Year - y years, so a window starting in year y starts in the
                    ' current year instead.
                    sen.FirstTime = sen.FirstTime.AddYears(Now.Year - y)
                Next
            Next

            DS.Update(True)
        Next y

        Return (EndYear - StartYear + 1).ToString & " datasets created."

    End Function


End Class
