Imports BraviNo
Imports CommonTools
Imports CommonTools.GlobalVariables
Imports SqlEngine.Models

''' <summary>Runs a test with the SQL catalogue mode on, as a user's App.config would set it.</summary>
Public Class SqlMode
    Implements IDisposable
    ''' <summary>
    ''' Sets the shared flag on creation and clears it in Dispose, so a Using block limits SQL
    ''' catalogue mode to its own statements; this only works because TestSupport turns off parallel
    ''' test runs for the assembly.
    ''' </summary>
    Public Sub New()
        ExecutionVariables.isSqlVelraroMode = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ExecutionVariables.isSqlVelraroMode = False
    End Sub
End Class

Public Class SqlCatalogueTests

    ''' <summary>
    ''' Finds the catalogue record by application (the database Description), group, dataset name
    ''' and catalogue file path; the tests read a Nothing result as "no record".
    ''' </summary>
    Private Shared Function Record(ByVal db As DataBase, ByVal group As String, ByVal name As String) As sqlDatasetElement
        Return CType((New sqlDatasetElement).GetRecordByAttributes({"app_name", "group_name", "dataset_full_name", "velraro_path"}, {db.Description, group, name, db.FileName}, "", True), sqlDatasetElement)
    End Function

    ''' <summary>
    ''' Each call gives the database a fresh GUID-based Description, such as "app-" followed by 32
    ''' hex digits, so records left in the shared SQL catalogue by other runs never match Record's
    ''' app_name key.
    ''' </summary>
    Private Shared Function SqlDataBase(ByVal dir As TempFolder) As DataBase
        Dim db = New Engine().NewDataBase(dir.File("db.xml"))
        db.Description = "app-" & Guid.NewGuid().ToString("N")
        db.Groups.Add(New Groupe("OBS", "hydro", GroupeCategoryEnum.Real))
        Return db
    End Function

    <Fact>
    Public Sub WriteToSqlThenOpenFromSqlRebuildsGroupsAndDatasets()
        Using dir As New TempFolder
            Dim db = SqlDataBase(dir)
            db.Groups.Find("OBS").DataSets.Add(OneStationDataSet("Run 1", 1, 2))
            ' The catalogue is written while SQL mode is still off, so the read-back below shows
            ' the records came from writeToSQL itself.
            db.writeToSQL(dir.File("db.xml"))
            Using New SqlMode
                Dim fromSql = New Engine().sql_OpenFromSQL(dir.File("db.xml"))
                Assert.Equal(db.Description, fromSql.Description)
                Dim ds = fromSql.FindDataSet("OBS;Run 1")
                Assert.Equal("Run 1.single", ds.FileName)
                ' With the two stored values, the dataset's last date is one hour after midnight
                ' on the first day.
                Assert.Equal(New Date(2020, 1, 1, 1, 0, 0), ds.LastDate)
                Assert.Equal(New Single() {1, 2}, ds.Stations(0).Sensors(0).Values)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RenamesInSqlModeMoveTheRecords()
        Using dir As New TempFolder
            Using New SqlMode
                Dim db = SqlDataBase(dir)
                Dim g = db.Groups.Find("OBS")
                g.DataSets.Add(OneStationDataSet("Run 1", 1, 2))
                ' Adding a dataset in SQL mode creates its record straight away, and the writing
                ' flag is not left set afterwards.
                Assert.False(Record(db, "OBS", "Run 1").writing)
                g.DataSets.Find("Run 1").Description = "Run 2"
                ' Changing a dataset's Description re-keys its record, so nothing is left under
                ' the old name.
                Assert.Null(Record(db, "OBS", "Run 1"))
                Assert.Equal("Run 2.single", Record(db, "OBS", "Run 2").binary_path)
                g.Name = "MEASURES"
                ' Renaming the group moves the record too, and a fresh open from SQL finds the
                ' values under the new group;dataset;station;sensor path.
                Assert.NotNull(Record(db, "MEASURES", "Run 2"))
                Assert.Equal(New Single() {1, 2}, New Engine().sql_OpenFromSQL(dir.File("db.xml")).FindSensor("MEASURES;Run 2;Sion;Temperature").Values)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WaitingOnADatasetHeldByAnotherWriterTimesOut()
        Using dir As New TempFolder
            Using New SqlMode
                Dim db = SqlDataBase(dir)
                db.Groups.Find("OBS").DataSets.Add(OneStationDataSet("Run 1", 1))
                Dim ds = db.FindDataSet("OBS;Run 1")
                ' Marks the record as held by another writer and saves it, just as a second
                ' process would.
                Dim other = Record(db, "OBS", "Run 1")
                other.writing = True
                other.save("")
                Dim watch = Diagnostics.Stopwatch.StartNew()
                ' The third argument is the timeout in seconds, as the message checked below
                ' shows.
                Dim ex = Assert.Throws(Of Exception)(Function() ds.sql_waitUntilDatasetElementIsFree(True, 1, 2, False))
                Assert.Contains("Timeout exceeded (2 seconds)", ex.Message)
                ' The elapsed time shows the call waited out the full timeout instead of failing
                ' at once.
                Assert.True(watch.ElapsedMilliseconds >= 2000)
                other.writing = False
                other.save("")
                ' Once the record is released the wait succeeds, and with True as its first
                ' argument it leaves the record marked as writing.
                Assert.True(ds.sql_waitUntilDatasetElementIsFree(True, 1, 2, False))
                Assert.True(Record(db, "OBS", "Run 1").writing)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DeletingTheRecordAndRemovingTheDataset()
        Using dir As New TempFolder
            Using New SqlMode
                Dim db = SqlDataBase(dir)
                Dim g = db.Groups.Find("OBS")
                g.DataSets.Add(OneStationDataSet("Run 1", 1))
                g.DataSets.Add(OneStationDataSet("Run 2", 1))
                Dim ds = db.FindDataSet("OBS;Run 1")
                Assert.True(ds.sql_deleteDatasetElement())
                ' The second delete returns False because the record is already gone.
                Assert.False(ds.sql_deleteDatasetElement())
                g.DataSets.Remove(db.FindDataSet("OBS;Run 2"))
                Assert.Null(Record(db, "OBS", "Run 2"))
                ' Removing a dataset from its group deletes both its record and its binary file in
                ' the folder named after the group.
                Assert.False(File.Exists(Path.Combine(dir.Path, "OBS", "Run 2.single")))

                Dim fake As New DataSet
                ' A dataset that belongs to no group is given catalogue coordinates by hand; after
                ' the insert it has a record that can be deleted like any other.
                fake.sql_updateToFakeDataset(db.Description, "OBS", "Run 3", db.FileName)
                fake.sql_insertOrUpdateInfo(False)
                Assert.NotNull(Record(db, "OBS", "Run 3"))
                Assert.True(fake.sql_deleteDatasetElement())
                Assert.Null(Record(db, "OBS", "Run 3"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SqlUtilsReadsWhatItWrites()
        Dim app = "app-" & Guid.NewGuid().ToString("N")
        ' Values go in as SQL literals, so text must carry its own quotes.
        Assert.True(SqlUtils.insertToTable("apps", {"name"}, {"'" & app & "'"}))
        Dim sid = SqlUtils.getAppSid(app)
        Assert.NotNull(sid)
        Assert.Null(SqlUtils.getAppSid(app & "-missing"))
        ' Rows are {sid, section, key, value}. Two values for one key are both kept in order, and
        ' a row whose value is Nothing does not come back from the read.
        SqlUtils.insertPilotVariables(New List(Of String()) From {New String() {sid, "pilot", "level", "3"}, New String() {sid, "pilot", "level", "4"}, New String() {sid, "pilot", "skipped", Nothing}})
        Dim vars = SqlUtils.readAllPilotVariables(app, "pilot")
        Assert.Equal({"3", "4"}, vars("level").ToArray())
        Assert.False(vars.ContainsKey("skipped"))

        ' A random execution number keeps these rows apart from others in the shared table.
        Dim execution = New Random().Next(100000, 999999)
        SqlUtils.insertToTable("regulation_values", {"execution_SID", "station", "time", "value"}, {execution.ToString(), "'A'", "'2020-01-01 01:00:00'", "2.5"})
        ' The rows are inserted with the later time first. The read below returns keys in time
        ' order, 00:00 then 01:00.
        SqlUtils.insertToTable("regulation_values", {"execution_SID", "station", "time", "value"}, {execution.ToString(), "'A'", "'2020-01-01 00:00:00'", "1.5"})
        Dim values = SqlUtils.readRegulationValues(execution, "A")
        Assert.Equal({New Date(2020, 1, 1), New Date(2020, 1, 1, 1, 0, 0)}, values.Keys.ToArray())
        Assert.Equal(1.5F, values(New Date(2020, 1, 1)))
        Assert.Equal({"A"}, SqlUtils.readRegulationStations(execution).ToArray())
        SqlUtils.deleteRegulations(execution)
        ' deleteRegulations removes every row of the execution, so no station is left.
        Assert.Empty(SqlUtils.readRegulationStations(execution))
    End Sub
End Class
