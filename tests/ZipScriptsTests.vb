Imports BraviNo

Public Class ZipScriptsTests

    <Fact>
    Public Sub CompressAllXbinFilesZipsEachFileBesideIt()
        Using dir As New TempFolder
            File.WriteAllText(dir.File("a.xbin"), "payload")
            ZipScripts.CompressAllXbinFilesInFolder(dir.Path)
            Assert.True(File.Exists(dir.File("a.xbin")))
            Assert.Equal({"a.xbin"}, ZipController.ListCompressedFilesFilteredByExtension(dir.File("a.zip"), "xbin").ToArray())
            Dim content As New MemoryStream
            ' The zip entry keeps the file's name and its exact bytes.
            ZipController.GetStreamFromCompressedFile(dir.File("a.zip"), "a.xbin", content)
            Assert.Equal("payload", Text.Encoding.UTF8.GetString(content.ToArray()))
        End Using
    End Sub

    <Fact>
    Public Sub CompressAndDecompressWholeDataBase()
        Using dir As New TempFolder
            NewDataBaseWithGroup(dir).Groups.Find("OBS").DataSets.Add(OneStationDataSet("Run 1", 1, 2))
            ' Compressing the whole database swaps each .single file for a .zip. The catalogue
            ' then names the zip, and values still load through it.
            ZipScripts.CompressFullVelraro(dir.File("db.xml"))
            Assert.False(File.Exists(Path.Combine(dir.Path, "OBS", "Run 1.single")))
            Dim ds = New Engine().Open(dir.File("db.xml")).FindDataSet("OBS;Run 1")
            Assert.Equal("Run 1.zip", ds.FileName)
            Assert.Equal(New Single() {1, 2}, ds.Stations(0).Sensors(0).Values)
            ' Decompressing reverses this: the zip goes, the catalogue points back at the .single
            ' file, and the values are unchanged.
            ZipScripts.DeCompressFullVelraro(dir.File("db.xml"))
            Assert.False(File.Exists(Path.Combine(dir.Path, "OBS", "Run 1.zip")))
            Dim back = New Engine().Open(dir.File("db.xml")).FindDataSet("OBS;Run 1")
            Assert.Equal("Run 1.single", back.FileName)
            Assert.Equal(New Single() {1, 2}, back.Stations(0).Sensors(0).Values)
        End Using
    End Sub

    <Fact>
    Public Sub ConvertToConstantTimeStepResamplesVariableStepFiles()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            Dim ds = OneStationDataSet("Run 1")
            ds.Stations(0).Sensors.Clear()
            Dim halfHourly = HourlySensor("T", SensorCategoryEnum.Temperature, New Date(2020, 1, 1), 0, 10, 20, 30, 40)
            ' A 1800-second step makes the five samples half-hourly, from 00:00 to 02:00.
            halfHourly.TimeStep = 1800
            ds.Stations(0).Sensors.Add(halfHourly)
            db.Groups.Find("OBS").DataSets.Add(ds)
            ZipScripts.ConvertDatasetToConstantTimeStep(ds, 3600)
            Dim back = New Engine().Open(dir.File("db.xml")).FindSensor("OBS;Run 1;Sion;T")
            Assert.Equal(3600, back.TimeStep)
            ' Resampling to 3600 seconds keeps the samples at whole hours: 0 at 00:00, 20 at 01:00
            ' and 40 at 02:00. The file is rewritten at version 1.004.
            Assert.Equal(New Single() {0, 20, 40}, back.Values)
            Assert.Equal(1.004F, back.Station.DataSet.Version)
        End Using
    End Sub

    <Fact>
    Public Sub ConvertWholeDataBaseRewritesEveryDatasetAtVersion1004()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            db.Groups.Find("OBS").DataSets.Add(OneStationDataSet("Run 1", 1, 2))
            Dim file = Path.Combine(dir.Path, "OBS", "Run 1.single")
            ' A freshly written binary file is at version 1.003. Converting the whole database
            ' rewrites it at 1.004 and keeps its values.
            Assert.Equal(1.003F, FileVersion(file))
            ZipScripts.ConvertFullVelraroToConstantTimeStep(db)
            Assert.Equal(1.004F, FileVersion(file))
            Assert.Equal(New Single() {1, 2}, New Engine().Open(dir.File("db.xml")).FindSensor("OBS;Run 1;Sion;Temperature").Values)
        End Using
    End Sub

    ''' <summary>
    ''' Skips the three header strings and the Int64 date to read the version Single that follows
    ''' them.
    ''' </summary>
    Private Shared Function FileVersion(ByVal file As String) As Single
        Using br As New BinaryReader(IO.File.OpenRead(file))
            br.ReadString() : br.ReadString() : br.ReadString() : br.ReadInt64()
            Return br.ReadSingle()
        End Using
    End Function
End Class
