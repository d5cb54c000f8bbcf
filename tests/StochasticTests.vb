Imports BraviNo

Public Class StochasticTests

    ''' <summary>
    ''' Temperature and precipitation are held constant at 10 and 2 for every hour, so expected
    ''' scenario values do not depend on which reference days are drawn.
    ''' </summary>
    Private Shared Function Reference(ByVal db As DataBase, ByVal first As Date, ByVal hours As Integer) As DataSet
        Dim ds As New DataSet("Ref", Now, Now)
        Dim st As New Station("Sion", 0, 0, 0)
        st.Sensors.Add(HourlySensor("T", SensorCategoryEnum.Temperature, first, Enumerable.Repeat(10.0F, hours).ToArray()))
        st.Sensors.Add(HourlySensor("P", SensorCategoryEnum.Precipitation, first, Enumerable.Repeat(2.0F, hours).ToArray()))
        ds.Stations.Add(st)
        db.Groups.Find("OBS").DataSets.Add(ds)
        Return ds
    End Function

    ''' <summary>A one-scenario generator from 2030-01-01 to dateEnd, with a correction row (factor 1.5, offset 2) for each day named.</summary>
    Private Shared Function Generator(ByVal db As DataBase, ByVal dir As TempFolder, ByVal dateEnd As Date, ByVal ParamArray correctedDays() As String) As StochasticGenerator
        ' Sion.txt is tab-separated with a header of date, p and t. Each named day multiplies
        ' precipitation by 1.5 and adds 2 to temperature.
        File.WriteAllLines(dir.File("Sion.txt"), {"date" & vbTab & "p" & vbTab & "t"}.Concat(correctedDays.Select(Function(d) d & vbTab & "1.5" & vbTab & "2")))
        Return New StochasticGenerator With {.BD = db, .GrName = "OBS", .DSName = "Ref", .FolderName = dir.Path, .NumCorDays = 3, .NumCorMonth = 1, .NumScenario = 1, .ScenarioName = "Scen",
            .DateStart = New Date(2030, 1, 1), .DateEnd = dateEnd, .DateStartRef = New Date(2000, 1, 1), .DateEndRef = New Date(2000, 12, 31)}
    End Function

    <Fact>
    Public Sub ScenarioTakesReferenceDaysWithTheStationCorrections()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            Reference(db, New Date(2000, 1, 1), 60 * 24)
            Dim gen = Generator(db, dir, New Date(2030, 1, 2), "01.01.2030", "02.01.2030")
            Assert.Equal("fertig!", gen.Climate_Generetor_Stochastic())
            ' The output dataset name is the scenario number followed by ScenarioName.
            Dim st = db.FindDataSet("OBS;1 Scen").Stations(0)
            Assert.Equal(New Date(2030, 1, 1), st.Sensors.Find("T").FirstTime)
            ' Two days from 2030-01-01 to 2030-01-02 give 48 hourly values.
            Assert.Equal(48, st.Sensors.Find("P").Count)
            ' Worked values: temperature 10 + 2 = 12 and precipitation 2 × 1.5 = 3 on corrected
            ' days.
            Assert.Equal(12.0F, st.Sensors.Find("T").interpolate(New Date(2030, 1, 2, 23, 0, 0)))
            Assert.Equal(3.0F, st.Sensors.Find("P").interpolate(New Date(2030, 1, 1, 5, 0, 0)))
            ' The reference dataset keeps its original value of 10.
            Assert.Equal(10.0F, db.FindDataSet("OBS;Ref").Stations(0).Sensors.Find("T").Values(100))
        End Using
    End Sub

    <Fact>
    Public Sub CorrectionFileWithAMissingDayAndAnEarlyEnd()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            Reference(db, New Date(2000, 1, 1), 60 * 24)
            Dim gen = Generator(db, dir, New Date(2030, 1, 3), "02.01.2030")
            gen.GrName = "NONE"
            Using New DialogAnswerer("OK")
                ' An unknown group name stops the run with this message; the same generator then
                ' succeeds once the name is set back.
                Assert.Equal("Bad Group name", gen.Climate_Generetor_Stochastic())
            End Using
            gen.GrName = "OBS"
            Assert.Equal("fertig!", gen.Climate_Generetor_Stochastic())
            Dim p = db.FindSensor("OBS;1 Scen;Sion;P")
            ' Only 2 January has a correction row, so precipitation is 2, then 3, then 2 across
            ' the three days.
            Assert.Equal({2.0F, 3.0F, 2.0F}, {p.interpolate(New Date(2030, 1, 1, 5, 0, 0)), p.interpolate(New Date(2030, 1, 2, 5, 0, 0)), p.interpolate(New Date(2030, 1, 3, 5, 0, 0))})
        End Using
    End Sub

    <Fact>
    Public Sub AnnualDatasetsAreYearlySlicesMovedToThisYear()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            Reference(db, New Date(1980, 1, 1), 48)
            Dim gen As New StochasticGenerator With {.BD = db, .GrName = "OBS", .DSName = "Ref"}
            ' Here 33 new datasets plus "Ref" give the 34 counted below. Each slice keeps its
            ' source year in its name but is shifted to 1 January of the current year.
            Assert.Equal("33 datasets created.", gen.BuildAnnualDatasetsFromReferenceDataset())
            Dim t = db.FindSensor("OBS;Ref 1980;Sion;T")
            Assert.Equal(New Date(Now.Year, 1, 1), t.FirstTime)
            Assert.Equal(48, t.Count)
            Assert.Equal(34, db.Groups.Find("OBS").DataSets.Count)
        End Using
    End Sub
End Class
