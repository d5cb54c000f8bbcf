Imports BraviNo

Public Class GroupAndDataSetTests

    <Fact>
    Public Sub GroupRenameMovesFolderAndRemoveDeletesItsFiles()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            Dim g = db.Groups.Find("OBS")
            ' Adding a dataset to a group writes its data file into the group's folder under the
            ' database folder.
            g.DataSets.Add(OneStationDataSet("Run 1", 1, 2))
            ' Renaming a group renames its folder on disk, so the old "OBS" folder must no longer
            ' exist afterwards.
            g.Name = "MEASURES"
            Assert.False(Directory.Exists(dir.File("OBS")))
            Assert.True(File.Exists(Path.Combine(dir.Path, "MEASURES", "Run 1.single")))
            ' Setting Owner is saved to db.xml at once, with no explicit Save call. A fresh
            ' Engine.Open therefore sees "meteo".
            g.Owner = "meteo"
            Dim reopened = New Engine().Open(dir.File("db.xml"))
            Assert.Equal("meteo", reopened.Groups.Find("MEASURES").Owner)
            ' Count is the number of values, 2 here. This shows the data file was found under the
            ' renamed folder.
            Assert.Equal(2, reopened.FindSensor("MEASURES;Run 1;Sion;Temperature").Count)
            ' Removing a group deletes its folder and drops it from the catalogue. A reopened
            ' database then lists no groups.
            db.Groups.Remove(g)
            Assert.False(Directory.Exists(Path.Combine(dir.Path, "MEASURES")))
            Assert.Equal(0, New Engine().Open(dir.File("db.xml")).Groups.Count)
        End Using
    End Sub

    <Fact>
    Public Sub GroupOfAnExistingNameGetsItsOwnFolderAndRenameMovesOnlyTheGroupFolder()
        Using dir As New TempFolder
            Dim home = Directory.CreateDirectory(dir.File("data")).FullName
            Dim db = New Engine().NewDataBase(Path.Combine(home, "db.xml"))
            ' The database folder itself is named "data", so this group's folder is home/data,
            ' nested inside a folder of the same name.
            db.Groups.Add(New Groupe("data", "hydro", GroupeCategoryEnum.Real))
            Dim first = db.Groups.Find("data")
            first.DataSets.Add(OneStationDataSet("Run 1", 1, 2))
            Dim second As New Groupe("data", "hydro", GroupeCategoryEnum.Real)
            db.Groups.Add(second)
            ' A second group with a name already in use is renamed to "data - " followed by a
            ' timestamp, and it gets its own folder.
            Assert.StartsWith("data - ", second.Name)
            ' "data - " is 7 characters long, so Substring(7, 19) takes the 19-character
            ' "dd.MM.yyyy HH.mm.ss" stamp. The parsed stamp must fall within the last minute.
            Assert.InRange(Date.ParseExact(second.Name.Substring(7, 19), "dd.MM.yyyy HH.mm.ss", Globalization.CultureInfo.InvariantCulture), Now.AddMinutes(-1), Now)
            Assert.True(Directory.Exists(Path.Combine(home, second.Name)))
            Assert.True(File.Exists(Path.Combine(home, "data", "Run 1.single")))
            ' Only home/data moves to home/obs. The database folder and its db.xml stay put, as
            ' the reopen below shows.
            first.Name = "obs"
            Assert.True(File.Exists(Path.Combine(home, "obs", "Run 1.single")))
            Assert.Equal(2, New Engine().Open(Path.Combine(home, "db.xml")).FindSensor("obs;Run 1;Sion;Temperature").Count)
        End Using
    End Sub

    <Fact>
    Public Sub DataSetRenameRenamesFileAndRemoveLabelOnlyKeepsIt()
        Using dir As New TempFolder
            Dim g = NewDataBaseWithGroup(dir).Groups.Find("OBS")
            g.DataSets.Add(OneStationDataSet("Run 1", 1, 2))
            Dim ds = g.DataSets.Find("Run 1")
            ds.Description = "Run 12:00"
            ' The file name follows the description, with the colon, which is not valid in a file
            ' name, turned into a dot: "Run 12:00" becomes "Run 12.00.single".
            Dim renamed = Path.Combine(dir.Path, "OBS", "Run 12.00.single")
            Assert.True(File.Exists(renamed))
            Assert.Equal(New Single() {1, 2}, ds.Stations(0).Sensors.Find("Temperature").Values)
            ' RemoveLabelOnly drops the dataset from the group but leaves its file on disk.
            g.DataSets.RemoveLabelOnly(ds)
            Assert.True(File.Exists(renamed))
            Assert.Null(g.DataSets.Find("Run 12:00"))
            ' Re-adding with False does not write the data again. Remove then deletes the file
            ' that was kept.
            g.DataSets.Add(ds, False)
            g.DataSets.Remove(ds)
            Assert.False(File.Exists(renamed))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateSavesChangesAndCloseReloadsFromFile()
        Using dir As New TempFolder
            Dim g = NewDataBaseWithGroup(dir).Groups.Find("OBS")
            g.DataSets.Add(OneStationDataSet("Run 1", 1, 2))
            Dim ds = g.DataSets.Find("Run 1")
            ' Appending at 02:00 extends the series from 00:00–01:00 by one hour.
            ds.Stations(0).Sensors.Find("Temperature").AddOrReplace(New Date(2020, 1, 1, 2, 0, 0), 7)
            ' Update(False) saves the change to the file, and Close releases the in-memory copy.
            ds.Update(False)
            ds.Close()
            Assert.False(ds.IsInMemory)
            ' Reading Stations after Close loads the data from the file again, so the appended 7
            ' and the new LastDate must have been saved.
            Assert.Equal(New Single() {1, 2, 7}, ds.Stations(0).Sensors.Find("Temperature").Values)
            Assert.Equal(New Date(2020, 1, 1, 2, 0, 0), ds.LastDate)
            ds.Close()
            File.Delete(ds.FullFileName)
            ' With the file deleted, the reload triggered by Stations must fail.
            Assert.ThrowsAny(Of Exception)(Function() ds.Stations)
        End Using
    End Sub

    <Fact>
    Public Sub SortStationsAddsASortedCopyAndCleanCutsEverySensor()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            Dim g = db.Groups.Find("OBS")
            Dim ds = OneStationDataSet("Run 1", 1, 2, 3, 4)
            Dim aarau As New Station("Aarau", 0, 0, 0)
            aarau.Sensors.Add(HourlySensor("Flow", SensorCategoryEnum.Debit, New Date(2020, 1, 1), 5, 6, 7))
            ds.Stations.Add(aarau)
            g.DataSets.Add(ds)
            ' SortStations leaves this dataset's order alone. It adds a separate sorted copy, "Run
            ' 1 sorted", to the group and saves it to the catalogue.
            ds.SortStations()
            Dim sorted = New Engine().Open(dir.File("db.xml")).FindDataSet("OBS;Run 1 sorted")
            Assert.Equal({"Aarau", "Sion"}, sorted.Stations.Cast(Of Station).Select(Function(s) s.Name).ToArray())
            Assert.Equal("Sion", ds.Stations(0).Name)
            ' Clean keeps the values from 01:00 to 02:00, both ends included, in every sensor.
            ' Sion's 1,2,3,4 at 00–03 h becomes 2,3 and Aarau's 5,6,7 becomes 6,7.
            ds.Clean(New Date(2020, 1, 1, 1, 0, 0), New Date(2020, 1, 1, 2, 0, 0))
            Assert.Equal(New Single() {2, 3}, ds.Stations(0).Sensors(0).Values)
            Assert.Equal(New Single() {6, 7}, ds.Stations(1).Sensors(0).Values)
            Assert.Equal(New Date(2020, 1, 1, 1, 0, 0), ds.FirstDateInDataset())
            Assert.Equal(New Date(2020, 1, 1, 2, 0, 0), ds.LastDateInDataset())
        End Using
    End Sub

    <Fact>
    Public Sub StationsOfTheSameNameAreEachKeptWhenSorted()
        Using dir As New TempFolder
            Dim g = NewDataBaseWithGroup(dir).Groups.Find("OBS")
            Dim ds = OneStationDataSet("Run 1", 1, 2)
            ds.Stations.Add(New Station("Sion", "SI2", "Meteo", 1, 1, 1))
            ds.Stations.Add(New Station("Aarau", "AAR", "Meteo", 0, 0, 0))
            g.DataSets.Add(ds)
            ds.SortStations()
            ' Both "Sion" stations are kept in the sorted copy, SIO before SI2, which is the order
            ' they were added.
            Assert.Equal({"AAR", "SIO", "SI2"}, g.DataSets.Find("Run 1 sorted").Stations.Cast(Of Station).Select(Function(s) s.Code).ToArray())
            ' Before sorting, index 1 is the SI2 station. After Sort it moves to index 2 still
            ' carrying Offset 7, so sorting reorders the station objects themselves.
            ds.Stations(1).Offset = 7
            ds.Stations.Sort()
            Assert.Equal({"AAR", "SIO", "SI2"}, ds.Stations.Cast(Of Station).Select(Function(s) s.Code).ToArray())
            Assert.Equal(7, ds.Stations(2).Offset)
            ' A station's FullPath is the dataset's path plus ";" and the station name, so
            ' same-named stations share a path.
            Assert.Equal(ds.FullPath & ";Sion", ds.Stations(2).FullPath)
        End Using
    End Sub

    <Fact>
    Public Sub GroupCategoryIsSavedAndCloneCopiesItsDatasets()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            Dim g = db.Groups.Find("OBS")
            g.DataSets.Add(OneStationDataSet("Run 1", 1, 2))
            g.Category = GroupeCategoryEnum.Simulated
            ' The category change is saved to db.xml. The lookup passes name, owner and category.
            Assert.Equal(GroupeCategoryEnum.Simulated, New Engine().Open(dir.File("db.xml")).Groups.Find("OBS", "hydro", GroupeCategoryEnum.Simulated).Category)
            ' Clone gives the group new dataset objects that keep the same Key values. Cloning the
            ' whole database does the same.
            Dim copy = g.Clone()
            Assert.Equal("OBS", copy.Name)
            Assert.NotSame(g.DataSets.Find("Run 1"), copy.DataSets.Find("Run 1"))
            Assert.Equal(g.DataSets.Find("Run 1").Key, copy.DataSets.Find("Run 1").Key)
            Assert.Equal(g.DataSets.Find("Run 1").Key, db.Clone().FindDataSet("OBS;Run 1").Key)
            db.Description = "app"
            ' Cloning the database must not open any form; the count of open forms is compared
            ' before and after.
            Dim shown = Windows.Forms.Application.OpenForms.Count
            Assert.Equal("app", db.Clone().Description)
            Assert.Equal(shown, Windows.Forms.Application.OpenForms.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ZippedDataSetIsWrittenAsPackageAndReadBack()
        Using dir As New TempFolder
            Dim g = NewDataBaseWithGroup(dir).Groups.Find("OBS")
            Dim ds = OneStationDataSet("Run 1", 4, 5, 6)
            ' A file name ending in .zip makes the dataset be stored as a zip package.
            ds.FileName = "Run 1.single.zip"
            g.DataSets.Add(ds)
            ' Renaming through Description keeps the ".single.zip" ending. The package holds an
            ' entry named "velraro_binary_file.xbin".
            ds.Description = "Run 2"
            Dim zipFile = Path.Combine(dir.Path, "OBS", "Run 2.single.zip")
            Assert.True(File.Exists(zipFile))
            Using z As New ICSharpCode.SharpZipLib.Zip.ZipFile(zipFile)
                Assert.NotNull(z.GetEntry("velraro_binary_file.xbin"))
            End Using
            Assert.Equal(New Single() {4, 5, 6}, New Engine().Open(dir.File("db.xml")).FindSensor("OBS;Run 2;Sion;Temperature").Values)
        End Using
    End Sub

    <Fact>
    Public Sub LegacyFileMovesToNewFileSystemThenBecomesSingleOnUpdate()
        Using dir As New TempFolder
            Dim db = NewDataBaseWithGroup(dir)
            ' A legacy double-precision file is written in the database's root folder rather than
            ' in a group folder.
            WriteLegacyDoubleFile(dir.File("zlegacy.xbin"), 0.5, 1.5)
            Dim ds As New DataSet("Run 1", Now, Now) With {.FileName = "zlegacy.xbin"}
            db.Groups.Find("OBS").DataSets.Add(ds, False)
            db.Save()
            ' The conversion moves the legacy file into the group folder as "Run 1.newFS" and
            ' deletes the original.
            ZipScripts.ConvertFullVelraroToNewFileSystem(dir.File("db.xml"))
            Assert.False(File.Exists(dir.File("zlegacy.xbin")))
            Assert.True(File.Exists(Path.Combine(dir.Path, "OBS", "Run 1.newFS")))

            Dim converted = New Engine().Open(dir.File("db.xml")).Groups.Find("OBS").DataSets.Find("Run 1")
            Assert.Equal(New Single() {0.5, 1.5}, converted.Stations(0).Sensors.Find("Rain").Values)
            ' Saving a converted dataset rewrites it as "Run 1.single" and removes the .newFS
            ' file. The reload after Close reads from the new file.
            converted.Update(False)
            Assert.Equal("Run 1.single", converted.FileName)
            Assert.False(File.Exists(Path.Combine(dir.Path, "OBS", "Run 1.newFS")))
            converted.Close()
            Assert.Equal(New Single() {0.5, 1.5}, converted.Stations(0).Sensors(0).Values)
        End Using
    End Sub

    <Fact>
    Public Sub VariableStepVersionIsReadBackWithTheSameValues()
        Using dir As New TempFolder
            Dim ds = OneStationDataSet("Run 1", 1, 2, 3)
            ' Turning ConstantTimeStep off makes WriteBinaryFile use the variable-step layout.
            ' Read must still rebuild the same values, start time and sensor Key.
            ds.ConstantTimeStep = False
            ds.WriteBinaryFile(dir.File("old.single"))
            Dim back As New DataSet
            back.Read(False, dir.File("old.single"))
            Dim s = back.Stations(0).Sensors(0)
            Assert.Equal(New Single() {1, 2, 3}, s.Values)
            Assert.Equal(New Date(2020, 1, 1), s.FirstTime)
            Assert.Equal(ds.Stations(0).Sensors(0).Key, s.Key)
        End Using
    End Sub

    <Fact>
    Public Sub DoublePrecisionLegacyFileIsRead()
        Using dir As New TempFolder
            WriteLegacyDoubleFile(dir.File("legacy.xbin"), 0.5, 1.5)
            Dim ds As New DataSet
            ds.Read(False, dir.File("legacy.xbin"))
            Dim st = ds.Stations(0)
            ' The legacy reader must recover the station altitude, the Rain values and a 600 s
            ' step from the double-precision layout.
            Assert.Equal(482.0F, st.Z)
            Assert.Equal(New Single() {0.5, 1.5}, st.Sensors.Find("Rain").Values)
            Assert.Equal(600, st.Sensors(0).TimeStep)
        End Using
    End Sub

    <Fact>
    Public Sub SearchReadsOnlyTheNamedStation()
        Using dir As New TempFolder
            Dim g = NewDataBaseWithGroup(dir).Groups.Find("OBS")
            Dim ds = OneStationDataSet("Run 1", 1, 2)
            ' The station name carries a "|22" suffix, yet Search("Visp", True) still matches it.
            Dim other As New Station("Visp|22", 1, 2, 3)
            other.Sensors.Add(HourlySensor("Flow", SensorCategoryEnum.Debit, New Date(2020, 1, 1), 8, 9))
            ds.Stations.Add(other)
            ds.FileName = "Run 1.zip"
            g.DataSets.Add(ds)
            ' After the search only the matched station remains loaded, so index 0 is Visp's Flow.
            ds.Search("Visp", True)
            Assert.Equal(1, ds.Stations.Count)
            Assert.Equal(New Single() {8, 9}, ds.Stations(0).Sensors(0).Values)
        End Using
    End Sub
End Class
