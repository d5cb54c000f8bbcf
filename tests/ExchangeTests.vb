Imports BraviNo

Public Class ExchangeTests

    ''' <summary>
    ''' Sion comes from OneStationDataSet. Visp adds a Flow series starting at 01:00 and two
    ''' computed sensors that hold no values.
    ''' </summary>
    Private Shared Function TwoStationDataSet() As DataSet
        Dim ds = OneStationDataSet("Run 1", 1, 2, 3)
        Dim visp As New Station("Visp", 10, 20, 650)
        visp.Sensors.Add(HourlySensor("Flow", SensorCategoryEnum.Debit, New Date(2020, 1, 1, 1, 0, 0), 5, 6))
        Dim rain As New CSPrecFromCumul With {.Description = "Rain rate"}
        visp.Sensors.Add(rain)
        visp.Sensors.Add(New CSTempfromDayMinMax With {.Description = "T range"})
        ds.Stations.Add(visp)
        Return ds
    End Function

    <Fact>
    Public Sub TextSchemaAndValuesRebuildTheDataSet()
        Using dir As New TempFolder
            NewDataBaseWithGroup(dir).Groups.Find("OBS").DataSets.Add(TwoStationDataSet())
            Dim source = New Engine().Open(dir.File("db.xml")).FindDataSet("OBS;Run 1")
            ' A fractional value is used so the text round trip must keep the decimal part.
            source.Stations.Find("Sion").Sensors(0).Values(0) = 1.5
            Dim culture = Threading.Thread.CurrentThread.CurrentCulture
            ' German culture writes 1.5 as "1,5". Export and import both run under it, and the
            ' culture is set back only after the import.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            source.ExportSchema(dir.File("schema.txt"))
            source.ExportToText(dir.File("values.txt"))
            Dim target As New DataSet
            ' ValidateSchema builds the stations and sensors, including their types and altitude,
            ' from the schema text. ImportFromText then fills in the values.
            Assert.Equal("OK", target.ValidateSchema(dir.File("schema.txt")))
            target.ImportFromText(dir.File("values.txt"))
            Threading.Thread.CurrentThread.CurrentCulture = culture
            Dim visp = target.Stations.Find("Visp")
            Assert.Equal(650.0F, visp.Z)
            Assert.IsType(Of CSPrecFromCumul)(visp.Sensors.Find("Rain rate"))
            Assert.IsType(Of CSTempfromDayMinMax)(visp.Sensors.Find("T range"))
            Assert.Equal(New Single() {5, 6}, visp.Sensors.Find("Flow").Values)
            Assert.Equal(New Date(2020, 1, 1, 1, 0, 0), visp.Sensors.Find("Flow").FirstTime)
            Assert.Equal(New Single() {1.5, 2, 3}, target.Stations.Find("Sion").Sensors(0).Values)
        End Using
    End Sub

    <Fact>
    Public Sub XmlSchemaAndSchemaFromDataSetCopyTheStructure()
        Using dir As New TempFolder
            Dim source = TwoStationDataSet()
            source.saveSchemaToXML(dir.File("schema.xml"))
            Dim doc As New Xml.XmlDocument
            doc.Load(dir.File("schema.xml"))
            ' One lastValue element is written per sensor: 3 for Sion, 6 for Flow, and "-" for
            ' each of the two computed sensors, which have no values.
            Assert.Equal({"3", "6", "-", "-"}, doc.GetElementsByTagName("lastValue").Cast(Of Xml.XmlNode).Select(Function(n) n.InnerText).ToArray())
            ' One offset element is written per station, so there are two.
            Assert.Equal(2, doc.GetElementsByTagName("offset").Count)
            Dim fromXml As New DataSet
            fromXml.ValidateSchemaFromXML(dir.File("schema.xml"))
            Assert.Equal(2, fromXml.Stations.Count)
            Assert.Equal(SensorCategoryEnum.Debit, fromXml.Stations.Find("Visp").Sensors.Find("Flow").Category)
            Dim fromDs As New DataSet
            ' ValidateSchemaFromDS copies the structure only: Visp gets all three sensors but Flow
            ' has no Values.
            Assert.Equal("OK", fromDs.ValidateSchemaFromDS(source))
            Assert.Equal(3, fromDs.Stations.Find("Visp").Sensors.Count)
            Assert.Null(fromDs.Stations.Find("Visp").Sensors.Find("Flow").Values)
        End Using
    End Sub

    <Fact>
    Public Sub TimeSeriesXmlRoundTrip()
        Using dir As New TempFolder
            Dim g = NewDataBaseWithGroup(dir).Groups.Find("OBS")
            g.DataSets.Add(OneStationDataSet("Run 1", 1.5, 2.5))
            Dim ds = g.DataSets.Find("Run 1")
            ds.WriteToXML(dir.File("series.xml"))
            Dim back As New DataSet("Back", Now, Now) With {.FileName = dir.File("series.xml")}
            ' Called with no argument, ReadFromXML reads the file set in FileName.
            back.ReadFromXML()
            Dim s = back.Stations.Find("Sion").Sensors(0)
            Assert.Equal(New Single() {1.5, 2.5}, s.Values)
            Assert.Equal(New Date(2020, 1, 1), s.FirstTime)
        End Using
    End Sub

    <Fact>
    Public Sub RunXmlFillsTheFourSensorsOfEachStation()
        Using dir As New TempFolder
            ' Each wert row gives a date and four attributes, and the reader turns them into four
            ' sensors per station. The station number "1-Visp" yields a station named Visp.
            File.WriteAllText(dir.File("run.xml"),
                "<run><station no=""1-Visp""><werte>" &
                "<wert dat=""01.01.2020 00:00"" q=""10"" p=""1"" s=""2000"" h=""80""/>" &
                "<wert dat=""01.01.2020 01:00"" q=""12"" p=""0"" s=""1000"" h=""85""/>" &
                "</werte></station></run>")
            Dim ds As New DataSet
            ds.ReadFromXML(dir.File("run.xml"))
            Dim visp = ds.Stations.Find("Visp")
            Assert.Equal(New Single() {10, 12}, visp.Sensors.Find("Debit").Values)
            ' Hauteur comes from the s attribute scaled down by 1000: 2000 becomes 2 and 1000
            ' becomes 1.
            Assert.Equal(New Single() {2, 1}, visp.Sensors.Find("Hauteur").Values)
            ' The one-hour gap between the two dates gives a 3600 s step.
            Assert.Equal(3600, visp.Sensors.Find("Humidity").TimeStep)
        End Using
    End Sub

    <Fact>
    Public Sub MergeCombinesOverlappingSeriesAndAddsNewStations()
        Dim target = OneStationDataSet("A", 1, 2, 3)
        Dim incoming As New DataSet
        Dim sion As New Station("Sion", 0, 0, 0)
        ' The incoming Sion series starts at 02:00, overlapping the target's last hour.
        sion.Sensors.Add(HourlySensor("Temperature", SensorCategoryEnum.Temperature, New Date(2020, 1, 1, 2, 0, 0), 30, 40))
        incoming.Stations.Add(sion)
        Dim visp As New Station("Visp", 0, 0, 0)
        visp.Sensors.Add(HourlySensor("Flow", SensorCategoryEnum.Debit, New Date(2020, 1, 1), 7))
        incoming.Stations.Add(visp)
        target.Merge(incoming)
        Dim merged = target.Stations.Find("Sion").Sensors(0)
        ' At 02:00 the incoming 30 replaces the target's 3, and 40 extends the series to 03:00.
        Assert.Equal(New Single() {1, 2, 30, 40}, merged.Values)
        Assert.Equal(New Date(2020, 1, 1), merged.FirstTime)
        Dim halfHourly As New DataSet
        halfHourly.Stations.Add(New Station("Sion", 0, 0, 0))
        ' The incoming values 50, 55, 60 fall at 04:00, 04:30 and 05:00 once the step is set to
        ' 1800 s.
        halfHourly.Stations(0).Sensors.Add(HourlySensor("Temperature", SensorCategoryEnum.Temperature, New Date(2020, 1, 1, 4, 0, 0), 50, 55, 60))
        halfHourly.Stations(0).Sensors(0).TimeStep = 1800
        target.Merge(halfHourly)
        ' Merged into the hourly series, only 50 at 04:00 and 60 at 05:00 are kept; 55 at 04:30 is
        ' dropped.
        Assert.Equal(New Single() {1, 2, 30, 40, 50, 60}, target.Stations.Find("Sion").Sensors(0).Values)
        Assert.Equal(New Single() {7}, target.Stations.Find("Visp").Sensors(0).Values)
    End Sub

    <Fact>
    Public Sub StationSearchesRankByDistanceAndCoverage()
        Dim ds As New DataSet
        ' The stations sit at (0,0), (3,4) and (10,0), named S0, S3 and S10, and each has rain
        ' from 00:00 to 02:00.
        For Each p In {({0, 0}), ({3, 4}), ({10, 0})}
            Dim st As New Station("S" & p(0), p(0), p(1), 0)
            st.Sensors.Add(HourlySensor("Rain", SensorCategoryEnum.Precipitation, New Date(2020, 1, 1), 1, 2, 3))
            ds.Stations.Add(st)
        Next
        Dim d1 = New Date(2020, 1, 1), d2 = New Date(2020, 1, 1, 2, 0, 0)
        Dim inRadius = ds.Stations.FindBySearchRadius(0, 0, 5, SensorCategoryEnum.Precipitation, SensorUnitEnum.None, d1, d2)
        ' With radius 5, S3 at distance exactly 5 is included and S10 at 10 is not.
        Assert.Equal({"S0", "S3"}, inRadius.Select(Function(s) s.Station.Name).ToArray())
        ' Extending the period one hour past the data leaves no station, so a station's data must
        ' cover the whole period to be returned.
        Assert.Empty(ds.Stations.FindBySearchRadius(0, 0, 5, SensorCategoryEnum.Precipitation, SensorUnitEnum.None, d1, d2.AddHours(1)))
        ' From (9,0) the squared distances are 1 for S10, 52 for S3 and 81 for S0, so the two
        ' closest are S10 then S3.
        Dim closest = ds.Stations.FindByNumberOfClosest(9, 0, 2, SensorCategoryEnum.Precipitation, SensorUnitEnum.None, d1, d2)
        Assert.Equal({"S10", "S3"}, closest.Select(Function(s) s.Station.Name).ToArray())
        Assert.Equal(1.0F, closest(0).DistanceAuCarre)
        ' From (3,3), S3 is at squared distance 1.
        Assert.Equal("S3", ds.Stations.FindSnow(3, 3, 1, SensorCategoryEnum.Precipitation)(0).Station.Name)
        ' The test expects an indexGridPoint of 2 and a squared distance of 0.25 for the first
        ' result.
        Dim grid = ds.Stations.FindGridStations(9, 0, 1, 2)
        Assert.Equal(2, grid(0).indexGridPoint)
        Assert.Equal(0.25F, grid(0).DistanceAuCarre)
        Assert.Equal("S3", ds.Stations.Find(3, 4).Name)
        ' The second FindOrAdd with the same name and coordinates returns the existing object, so
        ' only one station is added.
        Dim added = ds.Stations.FindOrAdd("New", 1, 1, 1)
        Assert.Same(added, ds.Stations.FindOrAdd("New", 1, 1, 1))
        Assert.Equal(4, ds.Stations.Count)
    End Sub

    <Fact>
    Public Sub DataBaseFindsByPath()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            db.Groups.Find("OBS").DataSets.Add(OneStationDataSet("Run 1", 1, 2))
            Assert.Equal("OBS", db.FindGroup("OBS").Name)
            ' Paths are semicolon-separated: group;dataset for datasets and
            ' group;dataset;station;sensor for sensors.
            Assert.Equal("Run 1", db.FindDataSet("OBS;Run 1").Description)
            ' A path that matches nothing is skipped, so only one dataset comes back.
            Assert.Single(db.FindDataSets(New List(Of String) From {"OBS;Run 1", "OBS;Missing"}))
            Assert.Equal(2, db.FindSensor("OBS;Run 1;Sion;Temperature").Count)
            ' A missing station yields Nothing rather than an error.
            Assert.Null(db.FindSensor("OBS;Run 1;Visp;Temperature"))
        End Using
    End Sub
End Class
