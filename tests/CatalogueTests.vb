Imports BraviNo
Imports CommonTools.GlobalVariables

Public Class CatalogueTests

    ''' <summary>
    ''' Adding a dataset to the Simulated group RESULTS is expected to write an export command to
    ''' dbmanager/logfile.txt under the base directory. The log is deleted first so the read sees
    ''' only this add.
    ''' </summary>
    <Fact>
    Public Sub UpdateOfAResultsDataSetStartsTheExportWithItsNames()
        Using dir As New TempFolder
            Dim db = New Engine().NewDataBase(dir.File("db.xml"))
            db.Description = "app"
            db.Groups.Add(New Groupe("RESULTS", "hydro", GroupeCategoryEnum.Simulated))
            Dim log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbmanager", "logfile.txt")
            File.Delete(log)
            db.Groups.Find("RESULTS").DataSets.Add(OneStationDataSet("Run 1", 1, 2))
            Dim line = File.ReadAllText(log)
            ' The command carries the application description, the group, the quoted dataset name
            ' and a file name made of that name plus ".single".
            Assert.Contains("-t rsExportServer2 appName app groups RESULTS dataset ""Run 1"" file ""Run 1.single""", line)
            ' The first date is written as day.month.year with the time.
            Assert.Contains("first_date ""01.01.2020 00:00:00""", line)

            File.Delete(log)
            Dim fine = OneStationDataSet("Run 2", 1, 2)
            ' A 600-second step is below one hour, so no command is logged and an error naming
            ' "timestep < 3600" is recorded instead.
            fine.Stations(0).Sensors(0).TimeStep = 600
            db.Groups.Find("RESULTS").DataSets.Add(fine)
            Assert.False(File.Exists(log))
            Assert.Contains("timestep < 3600", ExecutionVariables.logger.Errors.Last())
        End Using
    End Sub

    <Fact>
    Public Sub SaveIsRefusedWhenAnotherInstanceWroteTheCatalogueSince()
        Using dir As New TempFolder
            ' Creates and saves the catalogue; mine then opens it separately, as a second instance
            ' would.
            NewDataBaseWithGroup(dir)
            Dim mine = New Engine().Open(dir.File("db.xml"))
            ' Moving the write time 10 seconds ahead makes the file look rewritten after mine
            ' opened it. The Owner change below is then refused, and a fresh open still reads
            ' "hydro".
            File.SetLastWriteTime(dir.File("db.xml"), Now.AddSeconds(10))
            mine.Groups.Find("OBS").Owner = "someone else"
            Assert.Equal("hydro", New Engine().Open(dir.File("db.xml")).Groups.Find("OBS").Owner)
            ' The refusal appears in the most recent frmShowText. It is closed so it does not stay
            ' open into other tests.
            Dim refusal = Windows.Forms.Application.OpenForms.OfType(Of CommonTools.frmShowText)().Last()
            Assert.Contains("Error saving", refusal.RichTextBox1.Text)
            refusal.Close()
        End Using
    End Sub

    <Fact>
    Public Sub DataSetIdsAreWrittenAndReadAsText()
        Using dir As New TempFolder
            Dim ids As New DataSetIDs
            ids.Add(New DataSetID("OBS", "Run 1"))
            ids.Add(New DataSetID("RESULTS", "Run 2"))
            Using sw As New StreamWriter(dir.File("ids.txt"))
                ids.Write(sw)
            End Using
            Dim back As New DataSetIDs
            Using sr As New StreamReader(dir.File("ids.txt"))
                back.Read(sr)
            End Using
            ' The ids come back in their written order, and each group and dataset name survives
            ' intact, including the space in "Run 1".
            Assert.Equal({"OBS;Run 1", "RESULTS;Run 2"}, back.Select(Function(i) i.GroupeName & ";" & i.DataSetName).ToArray())
        End Using
    End Sub
End Class
