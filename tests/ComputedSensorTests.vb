Imports BraviNo

Public Class ComputedSensorTests

    ''' <summary>
    ''' A 86400-second step with ConstantAfter holds each day's value over its following hours: hour
    ''' 23 reads day one and hour 24 reads day two.
    ''' </summary>
    Private Shared Function Daily(ByVal name As String, ByVal ParamArray values() As Single) As MeasuredSensor
        Dim s = HourlySensor(name, SensorCategoryEnum.None, New Date(2020, 1, 1), values)
        s.TimeStep = 86400
        s.InterpolationMode = SensorInterpolationModeEnum.ConstantAfter
        Return s
    End Function

    ''' <summary>
    ''' Saves a dataset holding the sources and the four computed sensors, reopens the database and
    ''' returns the reloaded station "Sion".
    ''' </summary>
    Private Shared Function SavedAndReloaded(ByVal dir As TempFolder) As Station
        ' Each computed sensor names its sources by a path of group, dataset, station and sensor
        ' joined by ";", so the group and dataset names must match.
        Dim db = NewDataBaseWithGroup(dir)
        Dim ds As New DataSet("Run 1", Now, Now)
        Dim sion As New Station("Sion", 0, 0, 0)
        sion.Sensors.Add(HourlySensor("Cumul", SensorCategoryEnum.Precipitation, New Date(2020, 1, 1), 0, 2, 5, 5, 1, 4))
        sion.Sensors.Add(Daily("DayMean", 10, 12))
        sion.Sensors.Add(Daily("Tmin", 4, 4))
        sion.Sensors.Add(Daily("Tmax", 14, 14))
        sion.Sensors.Add(Daily("DayRain", 48, 0))
        ' Each day rises from 10 at hour 0 to 20 at hour 11 (10 + 11 × 10/11), then falls from 20
        ' at hour 12 to 10 at hour 23.
        Dim shape(47) As Single
        For h = 0 To 47
            shape(h) = If(h Mod 24 < 12, 10 + (h Mod 24) * 10 / 11, 20 - ((h Mod 24) - 12) * 10 / 11)
        Next
        sion.Sensors.Add(HourlySensor("Shape", SensorCategoryEnum.Temperature, New Date(2020, 1, 1), shape))
        sion.Sensors.Add(New CSPrecFromCumul With {.Description = "Rate", .CumulativePrecSensorFullpath = "OBS;Run 1;Sion;Cumul"})
        sion.Sensors.Add(New CSTempFromDayAverage With {.Description = "TAvg", .SensorJourFullpath = "OBS;Run 1;Sion;DayMean"})
        sion.Sensors.Add(New CSTempfromDayMinMax With {.Description = "TMinMax", .SensorFullpathTminJ = "OBS;Run 1;Sion;Tmin", .SensorFullpathTmaxJ = "OBS;Run 1;Sion;Tmax", .SensorJourFullRefH = "OBS;Run 1;Sion;Shape"})
        ' The two reference sensors come from the Visp and Brig stations added below.
        sion.Sensors.Add(New CSPrecFromDayAverage With {.Description = "PHour", .SensorJourFullpath = "OBS;Run 1;Sion;DayRain", .SensorFullPathRef1 = "OBS;Run 1;Visp;R", .SensorFullpathRef2 = "OBS;Run 1;Brig;R"})
        ds.Stations.Add(sion)
        For Each name In {"Visp", "Brig"}
            Dim st As New Station(name, 10, 10, 0)
            ' 96 zero hourly values starting 31 Dec cover both computed days.
            st.Sensors.Add(HourlySensor("R", SensorCategoryEnum.Precipitation, New Date(2019, 12, 31), New Single(95) {}))
            ds.Stations.Add(st)
        Next
        db.Groups.Find("OBS").DataSets.Add(ds)
        ' The reload looks the station up with "|" separators and the station's key.
        Return New Engine().Open(dir.File("db.xml")).FindStation("OBS|Run 1|" & sion.Key)
    End Function

    <Fact>
    Public Sub ComputedSensorsAreReadBackAndComputedFromTheirSources()
        Using dir As New TempFolder
            Dim sion = SavedAndReloaded(dir)
            Dim rate = sion.Sensors.Find("Rate")
            Assert.IsType(Of CSPrecFromCumul)(rate)
            ' Cumul 0, 2, 5, 5, 1, 4 gives 0, 2, 3, 0, then 1 where the total drops to 1 (the
            ' value itself), then 3.
            Assert.Equal(New Single() {0, 2, 3, 0, 1, 3}, rate.PointsForBindingList().Select(Function(p) p.Value).ToArray())

            Dim avg = sion.Sensors.Find("TAvg")
            ' The assertions on Count and Values follow this call.
            avg.PointsForBindingList()
            Assert.Equal(48, avg.Count)
            Assert.Equal(10.0F, avg.Values(23))
            Assert.Equal(12.0F, avg.Values(24))

            Dim minMax = sion.Sensors.Find("TMinMax")
            minMax.PointsForBindingList()
            ' Hours 0 and 12 are expected to take Tmin 4 and Tmax 14.
            Assert.Equal(4.0F, minMax.Values(0), 3)
            Assert.Equal(14.0F, minMax.Values(12), 3)

            Dim hourly = sion.Sensors.Find("PHour")
            Dim points = hourly.PointsForBindingList()
            Assert.Equal(48, points.Count)
            ' With zero references, a day total of 48 is expected to spread evenly as 2 per hour;
            ' day two's total of 0 gives 0.
            Assert.Equal(2.0F, points(5).Value)
            Assert.Equal(0.0F, points(30).Value)
            Assert.Equal(New Date(2020, 1, 1), points(0).Time)
        End Using
    End Sub

    <Fact>
    Public Sub GaugeInMetresGivesMillimetres()
        Dim metres = HourlySensor("Cumul", SensorCategoryEnum.Precipitation, New Date(2020, 1, 1), 0, 0.002, 0.005)
        metres.Unit = SensorUnitEnum.Metres
        Dim rate As New CSPrecFromCumul With {.CumulativePrecSensor = metres}
        rate.Compute()
        ' Metres are expected as millimetres: steps of 0.002 and 0.003 m give 2 and 3 mm. Rounding
        ' to 4 places removes the Single error.
        Assert.Equal(New Single() {0, 2, 3}, rate.Values.Select(Function(v) CSng(Math.Round(v, 4))).ToArray())
    End Sub

    <Fact>
    Public Sub HourlyShareOfADayAddsUpToItsTotalWithTenMinuteOrHourlyReferences()
        For Each stepSeconds In {600, 3600}
            Dim day = Daily("DayRain", 24)
            Dim sion As New Station("Sion", 0, 0, 0)
            sion.Sensors.Add(day)
            Dim refs As New List(Of Sensor)
            For Each name In {"Visp", "Brig"}
                ' 86400 \ step + 1 gives 145 samples at 10 minutes or 25 at one hour, with zeros
                ' at both ends.
                Dim samples = Enumerable.Repeat(1.0F, 86400 \ stepSeconds + 1).ToArray()
                samples(0) = 0
                samples(samples.Length - 1) = 0
                Dim r = HourlySensor("R", SensorCategoryEnum.Precipitation, New Date(2020, 1, 1), samples)
                r.TimeStep = stepSeconds
                Dim st As New Station(name, 10, 10, 0)
                st.Sensors.Add(r)
                refs.Add(r)
            Next
            ' Sources are set directly here rather than by path, so no catalogue is needed.
            Dim hourly As New CSPrecFromDayAverage With {.SensorJour = day, .SensorRef1 = refs(0), .SensorRef2 = refs(1)}
            hourly.Compute()
            Assert.Equal(24, hourly.Count)
            ' For either step, the 24 hourly shares must add back to the day total of 24.
            Assert.Equal(24.0F, hourly.Values.Sum(), 3)
        Next
    End Sub
End Class
