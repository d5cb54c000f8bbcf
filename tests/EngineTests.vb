Imports BraviNo

Public Class EngineTests

    <Fact>
    Public Sub NewDataBaseWritesXmlAndVelraroAndOpenReadsTheCatalogueBack()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            ' Creating a database writes both db.xml and db.velraro and creates a folder for each
            ' group.
            Assert.True(File.Exists(dir.File("db.xml")))
            Assert.True(File.Exists(dir.File("db.velraro")))
            Assert.True(Directory.Exists(dir.File("OBS")))
            db.Groups.Find("OBS").DataSets.Add(OneStationDataSet("Run 1", 1, 2, 3))
            Assert.True(File.Exists(Path.Combine(dir.Path, "OBS", "Run 1.single")))

            Dim reopened = New Engine().Open(dir.File("db.xml"))
            Dim ds = reopened.Groups.Find("OBS").DataSets.Find("Run 1")
            ' Opening reads only the catalogue. A dataset is not in memory until its Stations are
            ' requested.
            Assert.False(ds.IsInMemory)
            Dim sensor = ds.Stations.Find("Sion").Sensors.Find("Temperature")
            Assert.Equal(New Single() {1, 2, 3}, sensor.Values)
            ' Three hourly values starting at 00:00 give a LastTime of 02:00.
            Assert.Equal(New Date(2020, 1, 1, 2, 0, 0), sensor.LastTime)
            Assert.Equal(New Date(2020, 1, 1), ds.FirstDate)
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRemovesDatasetFilesAndCatalogue()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            db.Groups.Find("OBS").DataSets.Add(OneStationDataSet("Run 1", 1))
            Dim file = db.Groups.Find("OBS").DataSets.Find("Run 1").FullFileName
            ' Delete removes the dataset's data files as well as the catalogue file.
            Call New Engine().Delete(db)
            Assert.False(IO.File.Exists(file))
            Assert.False(IO.File.Exists(dir.File("db.xml")))
        End Using
    End Sub
End Class
