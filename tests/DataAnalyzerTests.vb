Imports BraviNo

Public Class DataAnalyzerTests
    Private Shared ReadOnly T0 As New Date(2020, 1, 1)

    ''' <summary>
    ''' Builds a dataset holding one station with one hourly sensor of the given values, starting at
    ''' T0. The tests use it both as an ensemble member and as an observation series.
    ''' </summary>
    Private Shared Function Member(ByVal name As String, ByVal station As String, ByVal sensor As String, ByVal ParamArray values() As Single) As DataSet
        Dim ds As New DataSet(name, Now, Now)
        Dim st As New Station(station, 0, 0, 0)
        st.Sensors.Add(HourlySensor(sensor, SensorCategoryEnum.Debit, T0, values))
        ds.Stations.Add(st)
        Return ds
    End Function

    ''' <summary>
    ''' Every test here works in the "OBS" group, which NewDataBaseWithGroup creates. Pointing Group
    ''' at any other name makes CompileDS and Persistance return "No group", as the end of the first
    ''' test shows.
    ''' </summary>
    Private Shared Function Analyzer(ByVal db As DataBase) As DataAnalyzer
        Dim a As New DataAnalyzer With {.VELRARO = db}
        a.Group = "OBS"
        Return a
    End Function

    <Fact>
    Public Sub CompileDSMergesMembersRankedByPeak()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            Dim g = db.Groups.Find("OBS")
            ' Member datasets must be named this prefix, built by StringDater from T0, followed by
            ' " 01", " 02" and so on up to NBMember.
            Dim prefix = New DataManager().StringDater(T0, "Prévision LEPS du ")
            Dim a = Analyzer(db)
            a.NBMember = 3
            a.DateStart = T0
            a.DateEnd = T0
            a.ListStations = New List(Of String) From {"A|22"}
            ' CompileDS reports a missing base while no member exists. With only two of the three
            ' members it reports "Bad dataset name.", so every member up to NBMember must be
            ' present before it answers "OK".
            Assert.Equal("Bad name for DS Base", a.CompileDS())
            g.DataSets.Add(Member(prefix & " 01", "A|22", "Qs", 9, 1, 1))
            g.DataSets.Add(Member(prefix & " 02", "A|22", "Qs", 1, 5, 2))
            Assert.Equal("Bad dataset name.", a.CompileDS())
            g.DataSets.Add(Member(prefix & " 03", "A|22", "Qs", 5, 4, 3))
            Assert.Equal("OK", a.CompileDS())
            ' Outputs are named "Prévision LEPS 24h NN" plus the station. The expected order puts
            ' {1,5,2} first and {9,1,1} last, even though {9,1,1} holds the largest single value.
            Assert.Equal(New Single() {1, 5, 2}, g.DataSets.Find("Prévision LEPS 24h 01 A|22").Stations(0).Sensors(0).Values)
            Assert.Equal(New Single() {5, 4, 3}, g.DataSets.Find("Prévision LEPS 24h 02 A|22").Stations(0).Sensors(0).Values)
            Assert.Equal(New Single() {9, 1, 1}, g.DataSets.Find("Prévision LEPS 24h 03 A|22").Stations(0).Sensors(0).Values)
            a.Group = "NONE"
            Assert.Equal("No group", a.CompileDS())
            Assert.Equal("No group", a.Persistance())
        End Using
    End Sub

    <Fact>
    Public Sub PersistanceShiftsObservationsByTheLeadTime()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            db.Groups.Find("OBS").DataSets.Add(Member("Obs", "X|1", "Q", 1, 2))
            Dim a = Analyzer(db)
            a.DatasetName = "Obs"
            Assert.Equal("OK", a.Persistance())
            ' The shifted copy goes into the same group as "Obs PERSISTANCE 24h", keeping station
            ' and sensor names. A sensor is found by the path group;dataset;station;sensor.
            Dim shifted = db.FindSensor("OBS;Obs PERSISTANCE 24h;X|1;Q")
            ' Only the time axis moves: the first value now sits at T0 + 24 h and the values
            ' themselves are unchanged.
            Assert.Equal(T0.AddHours(24), shifted.FirstTime)
            Assert.Equal(New Single() {1, 2}, shifted.Values)
        End Using
    End Sub

    <Fact>
    Public Sub QuantilesOfSixteenMembers()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            For p = 1 To 16
                ' Member p holds p for the first hour and p+10 for the second. Across the sixteen
                ' members each hour therefore spans 1..16 or 11..26.
                db.Groups.Find("OBS").DataSets.Add(Member("LEPS CL" & p.ToString("00"), "A|22", "Qs", p, p + 10))
            Next
            Dim a = Analyzer(db)
            a.DatasetName = "LEPS CL01"
            Assert.Equal("OK ! hard work", a.CreateQuantilesFromLEPS())
            ' For the values 1..16 the test expects 5 at 25% and 8.5 at 50%, which is midway
            ' between 8 and 9. The second hour expects the same results plus 10.
            Assert.Equal(New Single() {5, 15}, db.FindSensor("OBS;Quantile 25%;A|22;Qs").Values)
            Assert.Equal(New Single() {8.5, 18.5}, db.FindSensor("OBS;Quantile 50%;A|22;Qs").Values)
            Assert.Equal(T0, db.FindSensor("OBS;Quantile 75%;A|22;Qs").FirstTime)
        End Using
    End Sub

    <Fact>
    Public Sub ListOfStationsIsReadOneNamePerLine()
        Using dir As New TempFolder
            File.WriteAllLines(dir.File("stations.txt"), {"A|22", "B|20"})
            Dim list As New List(Of String) From {"old"}
            ' The list passed in is cleared before it is filled, so "old" does not survive. Each
            ' line of the file becomes one entry.
            Call New DataAnalyzer().CreateListofStations(dir.File("stations.txt"), list)
            Assert.Equal({"A|22", "B|20"}, list.ToArray())
        End Using
    End Sub
End Class
