' Holds one dataset of stations and their sensors, loading it lazily from a binary file (plain,
' .single, zipped, or .newFS, which Save turns into .single) the first time Stations is read, and
' writing it back through Save by way of a backup copy. Update is the main write path: in SQL mode
' it first waits for and takes the SQL record's writing flag, then saves the binary, recomputes
' FirstDate and LastDate, releases the flag together with the new metadata, saves the owning
' database and may export to Fonto. The Description setter renames both the file on disk and the
' SQL record, so Description, FileName and FullFileName stay tied together. Text, schema and XML
' import and export methods read or fill the same Stations collection; every reader calls Clear
' first and then links mStations back to this dataset.
Option Explicit On
Option Strict On

Imports System.Windows.Forms
Imports System.IO.Packaging
Imports System.IO
Imports System.Xml
Imports CommonTools
Imports CommonTools.GlobalVariables
Imports CommonTools.GlobalVariables.ExecutionVariables
Imports CommonTools.XmlTools
Imports CommonTools.FormatTools

Public Class DataSet

#Region "Implémentation SQL"

    ''' <summary>
    ''' Looks up the SQL record by application description, group name, dataset description and velraro
    ''' path, creating it if it is missing. It then saves only when a field differs.
    ''' </summary>
    Private Function sql_getOrCreateDatasetElement(writing As Boolean) As SqlEngine.Models.sqlDatasetElement
        ' The four values below are the lookup keys of the SQL record: the owning database's
        ' description, the group name, this dataset's description, and the database file name used
        ' as the velraro path. All four must match exactly for the same record to be found again,
        ' so changing the description has to move the record explicitly, as the Description setter
        ' does.
        Dim AppName As String = Groupe.DataBase.Description
        Dim GroupName As String = Groupe.Name
        Dim DatasetFullName As String = Description
        Dim VelraroPath As String = Groupe.DataBase.FileName


        ' *  *  * Read if exists
        '   *  *
        '     *
        Dim dEl As SqlEngine.Models.sqlDatasetElement = SqlEngine.Models.sqlDatasetElement.getOrCreate(AppName, GroupName, DatasetFullName, VelraroPath, FileName, writing, FirstDate, LastDate, LastUpdate, DateCreated)

        '   *  *
        '  *  *  * Update if necessary
        If dEl.writing <> writing _
            Or dEl.binary_path <> FileName _
            Or dEl.first_date <> FirstDate _
            Or dEl.last_date <> LastDate _
            Or dEl.updated_on <> LastUpdate _
            Or dEl.created_on <> DateCreated Then


            ' Only reached when a compared field differs. The binary path and the four dates are
            ' copied from this dataset and saved at once, so even callers that only read the
            ' record push fresh metadata to the store.
            dEl.binary_path = FileName
            dEl.first_date = FirstDate
            dEl.last_date = LastDate
            dEl.updated_on = LastUpdate
            dEl.created_on = DateCreated
            dEl.save("")
        End If

        ' The returned record reflects the store after any save above; callers such as
        ' sql_DatasetElementIsOccupied read its writing flag.
        Return dEl
    End Function



    Public Sub sql_insertOrUpdateInfo(writing As Boolean)

        ' This lookup may already save once when metadata differs. The assignments below then also
        ' set the writing flag and save unconditionally, so the record always ends with this
        ' call's writing value.
        Dim dEl As SqlEngine.Models.sqlDatasetElement = sql_getOrCreateDatasetElement(writing)


        ' Passing False here is how Update releases the record it held while saving; passing True
        ' marks the record as taken.
        dEl.writing = writing
        dEl.binary_path = FileName
        dEl.first_date = FirstDate
        dEl.last_date = LastDate
        dEl.updated_on = LastUpdate
        dEl.created_on = DateCreated

        dEl.save("")
    End Sub

    ''' <summary>
    ''' returns true if it's writing, else returns false
    ''' </summary>
    Public Function sql_DatasetElementIsOccupied(occupyElementIfFree As Boolean) As Boolean

        ' The same get-or-create path is used, so merely asking whether the dataset is busy also
        ' creates its record when none exists.
        Dim dEl As SqlEngine.Models.sqlDatasetElement = sql_getOrCreateDatasetElement(writing:=False)


        ' With occupyElementIfFree, a free record is marked writing and saved in the same call,
        ' and False then means the caller now holds it. A record that is already writing is left
        ' untouched and True is returned.
        If occupyElementIfFree Then
            If dEl.writing Then Return True
            dEl.writing = True
            dEl.save("")
            Return False
        Else
            ' Without occupying, this is a plain read of the stored flag.
            Return dEl.writing
        End If
    End Function

    ''' <summary>
    ''' Polls the record until it is free, optionally taking it, and on timeout either throws or
    ''' takes the record anyway.
    ''' </summary>
    Public Function sql_waitUntilDatasetElementIsFree(occupyElementWhenFree As Boolean, checkIntevalInSeconds As Integer, timeoutInSeconds As Integer, freeAfterTimeout As Boolean) As Boolean


        ' The stopwatch measures total wall time across polls, sleeps included, so the timeout
        ' bounds the whole wait rather than the number of checks.
        Dim sw As New Stopwatch()
        sw.Start()

        Do
            ' Each check goes through sql_DatasetElementIsOccupied, so with occupyElementWhenFree
            ' the first free observation also takes the record before True is returned.
            If sql_DatasetElementIsOccupied(occupyElementWhenFree) = False Then
                Return True
            End If

            ' The loop condition is tested after the sleep, so at least one check always runs and
            ' the last sleep can carry the wait past the timeout. With Update's values (3 s
            ' interval, 300 s timeout) that is about a hundred checks.
            System.Threading.Thread.Sleep(checkIntevalInSeconds * 1000)

        Loop While sw.ElapsedMilliseconds <= timeoutInSeconds * 1000

        ' On timeout the caller chooses between an exception and taking the record anyway:
        ' sql_insertOrUpdateInfo writes writing = occupyElementWhenFree with the current metadata,
        ' whatever the record held. That path leaves the function without a Return, so it yields
        ' False.
        If freeAfterTimeout = False Then
            Throw New System.Exception("Timeout exceeded (" & timeoutInSeconds & " seconds), waiting for dataset '" & Description & "'.")
        Else
            sql_insertOrUpdateInfo(occupyElementWhenFree)
        End If


    End Function

    ''' <summary>
    ''' returns true if it was deleted, else returns false
    ''' </summary>
    Public Function sql_deleteDatasetElement() As Boolean


        ' These are the same four keys as in sql_getOrCreateDatasetElement, but the lookup below
        ' only reads; when no record matches, nothing is created and False is returned.
        Dim AppName As String = Groupe.DataBase.Description
        Dim GroupName As String = Groupe.Name
        Dim DatasetFullName As String = Description
        Dim VelraroPath As String = Groupe.DataBase.FileName


        ' Column names and values are paired by position, so the two arrays must keep the same
        ' order.
        Dim dEl As SqlEngine.Models.sqlDatasetElement = CType((New SqlEngine.Models.sqlDatasetElement).GetRecordByAttributes(New String() {"app_name", "group_name", "dataset_full_name", "velraro_path"}, New String() {AppName, GroupName, DatasetFullName, VelraroPath}, "", True), SqlEngine.Models.sqlDatasetElement)

        If dEl IsNot Nothing Then
            dEl.delete("")
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Points this dataset at an SQL record through its four keys, using a group and database
    ''' object that hold only those values.
    ''' </summary>
    Public Sub sql_updateToFakeDataset(app_name As String, group_name As String, dataset_full_name As String, velraro_path As String)
        ' Description is assigned while mGroupe is still the current group. If that group has a
        ' database, the setter renames this dataset's file and SQL record before the group is
        ' swapped; on a dataset with no group it only stores the text.
        Me.Description = dataset_full_name

        ' The new group and database carry only the app name and the velraro path, which are
        ' exactly what the sql_ methods read to build their keys. A dataset set up this way can
        ' therefore address an existing SQL record.
        Me.mGroupe = New Groupe(group_name, "unkown", GroupeCategoryEnum.None)
        Me.mGroupe.DataBase = New DataBase()
        Me.mGroupe.DataBase.Description = app_name
        Me.mGroupe.DataBase.FileName = velraro_path
    End Sub


#End Region

    Private mDescription As String = "New DataSet"
    ''' <summary>
    ''' Creation, capture and reception dates default to the moment the object is built; the binary
    ''' readers leave them untouched.
    ''' </summary>
    Private mDateCreated As DateTime = Now
    Private mDateCapture As DateTime = Now
    Private mDateRecept As DateTime = Now
    ''' <summary>
    ''' Owned station list. Its DataSet back-reference points to this object while the data is
    ''' loaded and is cut by Clear, so every reader sets it again after clearing.
    ''' </summary>
    Private mStations As Stations
    ''' <summary>
    ''' Short file name, resolved against the database path and group folder by FullFileName. Its
    ''' extension (.zip, .single, .single.zip, .newFS) selects the storage format.
    ''' </summary>
    Private mFileName As String
    Private mOldFileName As String
    ''' <summary>
    ''' False means the stations live only on disk: reading Stations then triggers Read, and Save
    ''' writes nothing.
    ''' </summary>
    Private mIsInMemory As Boolean
    ''' <summary>
    ''' Format version written into the binary header. WriteBinaryStream sets it from
    ''' ConstantTimeStep, and ReadFromStream resets it after each load.
    ''' </summary>
    Private mVersion As Single = 1.003F
    ''' <summary>
    ''' Identity of the dataset: a fresh GUID for each constructed object, unless Clone or a Friend
    ''' caller overwrites it.
    ''' </summary>
    Private mKey As String
    Private mType As dataSetType
    Private mGroupe As Groupe
    ''' <summary>
    ''' Chooses the sensor layout passed to SensorFactory on write. ReadFromStream sets it to True
    ''' after every successful read.
    ''' </summary>
    Public ConstantTimeStep As Boolean = False
    ''' <summary>
    ''' Passed as the time step argument to SensorFactory.Read in ReadFromStream; Search passes 0
    ''' instead.
    ''' </summary>
    Public Timestep As Integer = 0
    ''' <summary>
    ''' First and last dates are recomputed from the sensors by Update and stored in the SQL record;
    ''' until then they hold the construction time.
    ''' </summary>
    Private mFirstDate As DateTime = Now
    Private mLastDate As DateTime = Now
    Private mLastUpdate As DateTime = Now
    Private mProbability As Single = 1
    ''' <summary>
    ''' GUID, user, computer and modification time come from the binary header. WriteBinaryStream
    ''' writes a new GUID each time, and ReadFromStream reads all four back for LastEdition.
    ''' </summary>
    Private mGuid As String
    Private mLastUser As String
    Private mLastComputer As String
    Private mLastDateModified As DateTime

    Public Delegate Sub ConcurrencyViolationEventHandler(UserName As String, ComputerName As String, LastModified As DateTime)
    Public Event ConcurrencyViolation As ConcurrencyViolationEventHandler

    Public Delegate Sub ErrorOnSaveEventHandler(Message As String)
    Public Event ErrorOnSave As ErrorOnSaveEventHandler

    Public Delegate Sub OpenedEventHandler()
    ''' <summary>
    ''' Raised after a successful Read, ReadFromXML or Search.
    ''' </summary>
    Public Event Opened As OpenedEventHandler

    Public Delegate Sub ClosedEventHandler()
    ''' <summary>
    ''' Raised by Close, including when Read clears the dataset after a failed attempt.
    ''' </summary>
    Public Event Closed As ClosedEventHandler

    ''' <summary>
    ''' Mirrors the Win32 MEMORYSTATUS structure with 32-bit fields in the order GlobalMemoryStatus
    ''' fills them.
    ''' </summary>
    Public Structure MEMORYSTATUS
        Public dwLength As Integer
        Public dwMemoryLoad As Integer
        Public dwTotalPhys As Integer
        Public dwAvailPhys As Integer
        Public dwTotalPageFile As Integer
        Public dwAvailPageFile As Integer
        Public dwTotalVirtual As Integer
        Public dwAvailVirtual As Integer
    End Structure

    Public Declare Function GlobalMemoryStatus Lib "kernel32" (ByRef lpBuffer As MEMORYSTATUS) As Integer

    ''' <summary>
    ''' Gives each new dataset its own GUID key and an empty, linked station list. IsInMemory starts
    ''' True, so reading Stations on a new dataset does not try to load a file that does not exist
    ''' yet.
    ''' </summary>
    Sub New()
        mKey = System.Guid.NewGuid.ToString
        mStations = New Stations()
        mStations.DataSet = Me
        mIsInMemory = True
    End Sub

    ' We delegate to the primary constructor
    Sub New(Description As String, DateCapture As DateTime, DateRecept As DateTime)
        Me.New()
        ' mDescription is written directly rather than through the Description property, which
        ' skips the file and SQL renaming done by the setter.
        mDescription = Description
        mDateCapture = DateCapture
        mDateRecept = DateRecept
    End Sub

    ''' <summary>
    ''' Builds a new dataset with the same description, capture and reception dates, key and
    ''' ConstantTimeStep, plus a clone of each station. The group, file name, Timestep and first and
    ''' last dates are not copied, so the clone has no file until a group assigns one.
    ''' </summary>
    Public Function Clone() As DataSet

        Clone = New DataSet(mDescription, mDateCapture, mDateRecept)
        Clone.Key = Key
        Clone.ConstantTimeStep = ConstantTimeStep

        ' Iterates mStations rather than Stations, so no load is triggered; the dataset has to be
        ' in memory for its stations to be copied.
        For Each DasStation As Station In mStations
            Clone.Stations.Add(DasStation.Clone)
        Next
    End Function

    ''' <summary>
    ''' Folds DS into this dataset station by station. Missing stations and sensors are cloned in,
    ''' and measured sensors present in both are combined onto one regular time axis, with the
    ''' incoming values taking precedence where the two overlap.
    ''' </summary>
    Public Sub Merge(ByVal DS As DataSet)


        ' The progress form is always created so that the Finally block can close it, but it is
        ' only shown and updated outside console mode.
        Dim frmProgress As New frmSuivi
        If Not isModeConsole Then
            frmProgress.ProgressBar1.Maximum = 100
            Application.DoEvents()
            frmProgress.Show()
        End If

        Try
            Dim cnter As Integer = 0

            Dim ft As DateTime
            Dim lt As DateTime

            Dim percent As Integer

            cnter = 1
            Try
                For Each station As Station In DS.Stations

                    Try
                        ' Counts from 1 over Count + 1, so the bar never reaches 100 inside the
                        ' loop: for 3 stations the steps are 25, 50 and 75 percent. The counter
                        ' only advances in the non-console branch.
                        percent = CInt(100 * cnter / (DS.Stations.Count + 1))


                        If Not isModeConsole Then
                            frmProgress.Title = "Merging : " & Description & " " & String.Format("{0:0.0%}", cnter / (DS.Stations.Count + 1)) & MemStatus()
                            frmProgress.ProgressBar1.Value = percent
                            cnter += 1

                            Application.DoEvents()
                            frmProgress.Refresh()
                        End If

                        Dim dStation As Station

                        ' Stations are matched by name only. A station absent here is cloned
                        ' whole, with all its sensors, and none of the sensor filtering below
                        ' applies to it.
                        dStation = Stations.Find(station.Name)

                        If dStation Is Nothing Then
                            dStation = station.Clone
                            Stations.Add(dStation)
                        Else
                            For Each sensor As Sensor In station.Sensors
                                ' Only measured sensors that have values and a first time from
                                ' year 1700 on are merged; computed and empty sensors of the
                                ' incoming station are ignored.
                                If sensor.Type <> SensorTypeEnum.Measured Then
                                    Continue For
                                End If

                                If sensor.Values Is Nothing Then
                                    Continue For
                                Else
                                    ft = sensor.FirstTime
                                    If ft.Year < 1700 Then
                                        Continue For
                                    End If
                                    lt = sensor.LastTime
                                End If
                                Dim dSensor As Sensor
                                ' Sensors are matched by description within the matching station.
                                dSensor = dStation.Sensors.Find(sensor.Description)

                                If dSensor Is Nothing Then
                                    dSensor = sensor.Clone
                                    dStation.Sensors.Add(dSensor)
                                Else 'check for existing events
                                    ' An existing sensor whose first time is in 1701 or earlier is
                                    ' treated as holding no real data and is replaced by a clone
                                    ' of the incoming one.
                                    If dSensor.FirstTime.Year <= 1701 Then
                                        dStation.Sensors.Remove(dSensor)
                                        dSensor = sensor.Clone
                                        dStation.Sensors.Add(dSensor)

                                    Else
                                        ' When both datasets belong to groups, an incoming sensor
                                        ' with fewer than two values is skipped. Only when either
                                        ' group is missing does a single value go on to the merge
                                        ' below.
                                        If Me.Groupe IsNot Nothing And DS.Groupe IsNot Nothing Then
                                            If sensor.Values.Count < 2 Then
                                                Continue For
                                            End If
                                        End If

                                        ' The incoming sensor is resampled onto the existing
                                        ' sensor's grid when its start is not a whole number of
                                        ' existing steps away, or when the steps differ. Example:
                                        ' existing start 00:00 with step 3600 and incoming start
                                        ' 00:30 give -1800 Mod 3600 = -1800, so the incoming
                                        ' sensor is realigned.
                                        If (CInt(dSensor.FirstTime.Subtract(sensor.FirstTime).TotalSeconds) Mod dSensor.TimeStep <> 0) _
                                        Or dSensor.TimeStep <> sensor.TimeStep Then
                                            'We need to change the date so that dSensor.FirstTime = sensor.Date(n) for some n
                                            Dim nNew As DateTime = sensor.DefineNewFirstDate(dSensor)

                                            sensor.ModifySensorWithOtherConstantTimeStep(nNew, dSensor.TimeStep)
                                            sensor.ModifySensorWithOtherConstantTimeStep(sensor.FirstTime, dSensor.TimeStep)
                                        End If

                                        Dim NewStart As DateTime
                                        Dim MaxStart As Sensor
                                        Dim Start As Integer
                                        Dim MaxNum As Integer
                                        Dim SensorHasTheMinimumFirstTime As Boolean = False

                                        ' MaxStart is the sensor that starts earlier, and NewStart
                                        ' is its first time; on equal starts the incoming sensor
                                        ' is chosen. Start is then the slot of the first incoming
                                        ' value counted from NewStart, which is 0 whenever the
                                        ' incoming sensor starts first or at the same time.
                                        If dSensor.FirstTime.Ticks < sensor.FirstTime.Ticks Then
                                            NewStart = dSensor.FirstTime
                                            MaxStart = dSensor
                                        Else
                                            NewStart = sensor.FirstTime
                                            MaxStart = sensor
                                            SensorHasTheMinimumFirstTime = True
                                        End If
                                        ' By this point sensor.TimeStep equals dSensor.TimeStep,
                                        ' either because the steps already matched or because of
                                        ' the realignment above. CInt rounds to the nearest slot.
                                        Start = CInt(sensor.FirstTime.Subtract(MaxStart.FirstTime).TotalSeconds / sensor.TimeStep)


                                        Dim NewLast As DateTime
                                        Dim MinLast As Sensor
                                        Dim Num As Integer

                                        ' NewLast is the later of the two last times; the merged
                                        ' series runs from NewStart to NewLast inclusive.
                                        If dSensor.LastTime.Ticks > sensor.LastTime.Ticks Then
                                            NewLast = dSensor.LastTime
                                            MinLast = dSensor
                                        Else
                                            NewLast = sensor.LastTime
                                            MinLast = sensor
                                        End If

                                        ' Worked example with hourly steps: existing data from
                                        ' 00:00 to 05:00 and incoming data from 02:00 to 07:00
                                        ' give NewStart 00:00, Start 2 and NewLast 07:00, so
                                        ' MaxNum = 7 + 1 = 8 slots.
                                        MaxNum = CInt(NewLast.Subtract(NewStart).TotalSeconds / sensor.TimeStep) + 1

                                        Dim vals(MaxNum - 1) As Single

                                        ' Slots before the incoming start come from the earlier
                                        ' sensor; if it has fewer values than slots, the last
                                        ' copied value is repeated. In the example, slots 0 and 1
                                        ' take the existing 00:00 and 01:00 values.
                                        For i As Integer = 0 To Start - 1
                                            If i < MaxStart.Values.Count Then
                                                vals(i) = MaxStart.Values(i)
                                            Else
                                                vals(i) = vals(i - 1)
                                            End If
                                        Next


                                        ' Num is the number of incoming values, measured from the
                                        ' merged start minus the leading slots: (7 + 1) - 2 = 6 in
                                        ' the example, filling slots 2 to 7.
                                        Num = CInt(sensor.LastTime.Subtract(MaxStart.FirstTime).TotalSeconds / sensor.TimeStep) + 1 - Start

                                        Dim incomingOffset As Integer = 0

                                        ' incomingOffset turns a slot index into an index in
                                        ' sensor.Values. When dSensor starts first, slot Start
                                        ' maps to sensor.Values(0). When the incoming sensor
                                        ' starts first, both indexes are the same.
                                        If Not SensorHasTheMinimumFirstTime Then
                                            incomingOffset = Start
                                        End If


                                        ' Incoming values overwrite every slot they cover, so
                                        ' where both sensors have data the incoming one wins. In
                                        ' the example, the existing values from 02:00 to 05:00 are
                                        ' replaced by incoming indexes 0 to 3.
                                        For i As Integer = Start To Start + Num - 1
                                            vals(i) = sensor.Values(i - incomingOffset)
                                        Next


                                        ' Trailing slots are filled only when the existing sensor
                                        ' ends later, by linear interpolation in the existing
                                        ' sensor at each slot time. Slots before its first time,
                                        ' which occur when the incoming series ends before the
                                        ' existing one begins, get 0. Example: incoming 00:00 to
                                        ' 03:00 and existing 02:00 to 07:00 fill slots 4 to 7 from
                                        ' the existing sensor.
                                        If dSensor.LastTime.Ticks > sensor.LastTime.Ticks Then
                                            For i As Integer = Start + Num To MaxNum - 1
                                                Dim curTime As DateTime = NewStart.AddSeconds(i * sensor.TimeStep)
                                                If curTime.Ticks < dSensor.FirstTime.Ticks Then
                                                    vals(i) = 0
                                                Else
                                                    vals(i) = dSensor.Values(curTime, SensorInterpolationModeEnum.Linear)
                                                End If
                                            Next
                                        End If

                                        ' The existing sensor is resized and its array replaced in
                                        ' place, so it keeps its identity in dStation.Sensors, and
                                        ' its FirstTime moves to NewStart.
                                        dSensor.init(vals.Count())
                                        dSensor.Values = vals
                                        dSensor.FirstTime = NewStart
                                    End If
                                End If
                            Next
                        End If

                    Catch ex As Exception
                        Throw
                    End Try
                Next
            Catch ex As Exception
                Throw
            End Try

        Finally
            ' Runs on success and on any rethrown error, so the progress form never outlives the
            ' merge.
            frmProgress.Close()
            frmProgress.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The setter is Friend, so the key is read-only outside this assembly; Clone uses it to give
    ''' the copy the same key.
    ''' </summary>
    Public Property Key() As String
        Get
            Return mKey
        End Get
        Friend Set(ByVal name As String)
            mKey = name
        End Set
    End Property

    ''' <summary>
    ''' Group name and description joined by a semicolon. A group is required, since mGroupe is read
    ''' without a check.
    ''' </summary>
    Public ReadOnly Property FullPath() As String
        Get
            Return mGroupe.Name & ";" & mDescription
        End Get
    End Property

    ''' <summary>
    ''' mIsInMemory is also True for a freshly constructed dataset whose header fields were never
    ''' read, so it then shows default values.
    ''' </summary>
    Public ReadOnly Property LastEdition() As String
        Get
            If Me.mIsInMemory Then
                Return mLastDateModified.ToString & " by " & mLastUser & " on " & mLastComputer
            Else
                Return "?"
            End If
        End Get
    End Property

    Public ReadOnly Property Version() As Single
        Get
            Return mVersion
        End Get
    End Property

    Public Property FileName() As String
        Get
            Return mFileName
        End Get
        Set(ByVal value As String)
            mFileName = value
        End Set
    End Property

    ''' <summary>
    ''' For the four known extensions, the path is rebuilt from Description rather than mFileName:
    ''' &lt;database path&gt;\&lt;group name&gt;\&lt;description with ':' as
    ''' '.'&gt;&lt;extension&gt;. Example: Description "Run 12:00" with a .single.zip file name
    ''' gives ...\&lt;group&gt;\Run 12.00.single.zip. Any other name is joined to the database path
    ''' without the group folder.
    ''' </summary>
    Public ReadOnly Property FullFileName(Optional NewFormat As Boolean = False) As String
        Get
            If mGroupe IsNot Nothing Then
                Dim st As String
                ' The order of the tests matters: ".single.zip" must be tried before ".zip" and
                ' ".single", both of which it also contains.
                If LCase(mFileName).Contains(".single.zip") Then
                    st = Path.Combine(mGroupe.DataBase.Path, mGroupe.Name, ReplaceDatasetCharacters(Description))
                    st = st & ".single.zip"
                    Return st
                ElseIf LCase(mFileName).Contains(".zip") Then
                    st = Path.Combine(mGroupe.DataBase.Path, mGroupe.Name, ReplaceDatasetCharacters(Description))
                    st = st & ".zip"
                    Return st
                ElseIf LCase(mFileName).Contains(".newfs") Then
                    st = Path.Combine(mGroupe.DataBase.Path, mGroupe.Name, ReplaceDatasetCharacters(Description))
                    st = st & ".newFS"
                    Return st
                ElseIf LCase(mFileName).Contains(".single") Then
                    st = Path.Combine(mGroupe.DataBase.Path, mGroupe.Name, ReplaceDatasetCharacters(Description))
                    st = st & ".single"
                    Return st
                Else
                    Return Path.Combine(mGroupe.DataBase.Path, mFileName)
                End If
            Else
                ' Without a group, mFileName is used as given, so it has to be a full path
                ' already.
                Return mFileName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike FullFileName, this path comes from mFileName. It therefore still names the existing
    ''' file after Description has changed but before FileName is updated, which the Description
    ''' setter relies on.
    ''' </summary>
    Public ReadOnly Property OldFullFileName() As String
        Get
            If mGroupe IsNot Nothing Then
                Dim st As String
                If LCase(mFileName).Contains(".zip") Then
                    st = Path.Combine(mGroupe.DataBase.Path, mGroupe.Name, ReplaceDatasetCharacters(mFileName))
                    ' Any ".zip" is removed and exactly one appended, so the result always ends
                    ' with ".zip".
                    st = st.Replace(".zip", "")
                    st = st & ".zip"
                    Return st
                ElseIf LCase(mFileName).Contains(".newfs") Then
                    st = Path.Combine(mGroupe.DataBase.Path, mGroupe.Name, ReplaceDatasetCharacters(mFileName))
                    Return st
                ElseIf LCase(mFileName).Contains(".single") Then
                    st = Path.Combine(mGroupe.DataBase.Path, mGroupe.Name, ReplaceDatasetCharacters(mFileName))
                    Return st
                Else
                    Return Path.Combine(mGroupe.DataBase.Path, mFileName)
                End If
            Else
                Return mFileName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Assigning a group that has a database to a dataset without a file name takes a random
    ''' dataset file name from that database; an existing name is kept.
    ''' </summary>
    Public Property Groupe() As Groupe
        Get
            Return mGroupe
        End Get
        Friend Set(ByVal value As Groupe)
            mGroupe = value
            If mGroupe IsNot Nothing Then
                If mGroupe.DataBase IsNot Nothing Then
                    If Me.FileName Is Nothing Then
                        Me.FileName = mGroupe.DataBase.GetRandomDatasetFileName
                    End If
                End If
            End If
        End Set
    End Property

    Public Property IsInMemory() As Boolean
        Get
            Return mIsInMemory
        End Get
        Friend Set(ByVal value As Boolean)
            mIsInMemory = value
        End Set
    End Property

    Public ReadOnly Property IsOnDisk() As Boolean
        Get
            Return Not IsInMemory
        End Get
    End Property

    ''' <summary>
    ''' Nothing happens when the value is unchanged. With a group and database, the file on disk is
    ''' renamed to the new name and the velraro or SQL store is updated.
    ''' </summary>
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            If value <> mDescription Then

                ' The old description is kept because the SQL record is still stored under it and
                ' must be looked up by it below.
                Dim oldDescription As String = mDescription
                mDescription = value

                If mGroupe IsNot Nothing Then
                    If mGroupe.DataBase IsNot Nothing Then


                        ' mFileName must be set when a group with a database is present. The
                        ' checks are case-sensitive and ordered so that ".single.zip" wins over
                        ' ".single" and ".zip". RenameFile takes only the new name and keeps the
                        ' folder; if the file is missing it throws, after mDescription has already
                        ' changed.
                        If mFileName.Contains(".newFS") Then
                            Dim newname As String
                            newname = ReplaceDatasetCharacters(mDescription) & ".newFS"
                            My.Computer.FileSystem.RenameFile(OldFullFileName, newname)
                            FileName = newname
                        ElseIf mFileName.Contains(".single.zip") Then
                            Dim newname As String
                            newname = ReplaceDatasetCharacters(mDescription) & ".single.zip"
                            My.Computer.FileSystem.RenameFile(OldFullFileName, newname)
                            FileName = newname
                        ElseIf mFileName.Contains(".single") Then
                            Dim newname As String
                            newname = ReplaceDatasetCharacters(mDescription) & ".single"
                            My.Computer.FileSystem.RenameFile(OldFullFileName, newname)
                            FileName = newname
                        ElseIf mFileName.Contains(".zip") Then
                            Dim newname As String
                            newname = ReplaceDatasetCharacters(mDescription) & ".zip"
                            My.Computer.FileSystem.RenameFile(OldFullFileName, newname)
                            FileName = newname
                        End If


                        If isSqlVelraroMode Then

                            If isSqlVelraroMode Then
                                ' Rename existing : Keep other properties.
                                Dim de = SqlEngine.Models.sqlDatasetElement.getOrCreate(Groupe.DataBase.Description, Groupe.Name, oldDescription, Groupe.DataBase.FileName, Nothing, False, Nothing, Nothing, Nothing, Nothing)
                                ' The record is looked up under the old description; only
                                ' dataset_full_name and binary_path change before it is saved.
                                de.dataset_full_name = mDescription
                                de.binary_path = Me.FileName
                                de.save("")
                            End If

                            ' In combined mode the velraro file is saved as well as the SQL record.
                            ' Without SQL mode only the velraro file is saved.
                            If isVELRAROModeAndSqlMode Then
                                mGroupe.DataBase.Save()
                            End If
                        Else
                            mGroupe.DataBase.Save()
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    Public Property Type() As dataSetType
        Get
            Return mType
        End Get
        Set(value As dataSetType)
            mType = value
        End Set
    End Property

    Public Property DateCreated() As DateTime
        Get
            Return mDateCreated
        End Get
        Friend Set(ByVal value As DateTime)
            mDateCreated = value
        End Set
    End Property

    Public Property DateCapture() As DateTime
        Get
            Return mDateCapture
        End Get
        Set(ByVal value As DateTime)
            mDateCapture = value
        End Set
    End Property

    Public Property DateRecept() As DateTime
        Get
            Return mDateRecept
        End Get
        Set(ByVal value As DateTime)
            mDateRecept = value
        End Set
    End Property

    ''' <summary>
    ''' Set by Update from FirstDateInDataset; DateTime.MinValue there means no sensor had a usable
    ''' first time.
    ''' </summary>
    Public Property FirstDate() As DateTime
        Get
            Return mFirstDate
        End Get
        Set(value As DateTime)
            mFirstDate = value
        End Set
    End Property

    Public Property LastDate() As DateTime
        Get
            Return mLastDate
        End Get
        Set(value As DateTime)
            mLastDate = value
        End Set
    End Property

    Public Property LastUpdate() As DateTime
        Get
            Return mLastUpdate
        End Get
        Set(value As DateTime)
            mLastUpdate = value
        End Set
    End Property

    Public Property Probability() As Single
        Get
            Return mProbability
        End Get
        Set(value As Single)
            mProbability = value
        End Set
    End Property

    ''' <summary>
    ''' Reading Stations on a dataset that is not in memory first loads it from FullFileName. Any
    ''' member that uses Stations rather than mStations can therefore cause disk reads, and can
    ''' throw once Read has used up its three attempts.
    ''' </summary>
    Public ReadOnly Property Stations() As Stations
        Get
            If Not mIsInMemory Then
                Read(Me.ConstantTimeStep)
            End If
            Return mStations
        End Get
    End Property

    ''' <summary>
    ''' Size in bytes of the file at FullFileName, or 0 when there is no group or no file exists
    ''' yet.
    ''' </summary>
    Public ReadOnly Property DataSize() As Long
        Get
            If mGroupe IsNot Nothing Then
                Dim FInfo As FileInfo = New FileInfo(Me.FullFileName)
                If FInfo.Exists Then
                    Return FInfo.Length
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' After Clear the dataset counts as on disk, so the next access to Stations reloads it from
    ''' the file.
    ''' </summary>
    Public Sub Close()
        Clear()
        RaiseEvent Closed()
    End Sub

    ''' <summary>
    ''' Reads from an explicit path instead of FullFileName; the format is chosen from that path's
    ''' extension, and a zip path also resets FileName.
    ''' </summary>
    Public Sub ReadFromBinaryFile(fullFilePath As String)
        Read(Me.ConstantTimeStep, fullFilePath)
    End Sub


    ''' <summary>
    ''' The order is binding. In SQL mode the record is first waited for and taken (3 s polls, up to
    ''' 300 s, then taken anyway); then the binary is saved, the dates are recomputed, and
    ''' sql_insertOrUpdateInfo(False) stores them and releases the record.
    ''' </summary>
    Public Sub Update(Optional MustExportToFonto As Boolean = True)

        If isSqlVelraroMode Then
            sql_waitUntilDatasetElementIsFree(True, 3, 300, True)
            Save()
        Else
            Save()
        End If

        ' Dates are recomputed after Save, from the stations just written.
        FirstDate = FirstDateInDataset()
        LastDate = LastDateInDataset()
        LastUpdate = Now
        ' Failures writing the SQL record or the database are logged and swallowed, so Update
        ' still goes on to the export.
        Try
            If isSqlVelraroMode Then
                sql_insertOrUpdateInfo(False)


                If isVELRAROModeAndSqlMode Then
                    mGroupe.DataBase.Save()
                End If

            Else
                mGroupe.DataBase.Save()
            End If
        Catch ex As Exception
            ExecutionVariables.logger.ErrorText(Now.ToString & ": DataSet XML Error:" & vbLf & ex.ToString)
        End Try

        Try
            ' An empty dataset yields MinValue from both date functions, which skips the export.
            If (FirstDate > DateTime.MinValue) And (LastDate > DateTime.MinValue) Then
                If MustExportToFonto Then
                    ' Export errors, including the time step check in ExportDatasetToFonto, are
                    ' logged here rather than thrown to the caller.
                    ExportDatasetToFonto()
                End If
            End If
        Catch ex As Exception
            ExecutionVariables.logger.ErrorText("Fonto Export : " & ex.ToString)
        End Try

    End Sub


    Private Sub ExportDatasetToFonto()
        ' Only datasets of the group named "RESULTS" are exported. Among them, a description
        ' containing LEPS or SEASONAL (in any case) must also contain "%", "low" or "high"
        ' (case-sensitive) to pass; all other RESULTS descriptions pass.
        If Me.Groupe.Name <> "RESULTS" Then
            Return
        ElseIf UCase(Me.Description).Contains("LEPS") Or UCase(Me.Description).Contains("SEASONAL") Then
            If Me.Description.Contains("%") Or Me.Description.Contains("low") Or Me.Description.Contains("high") Then
                'ok
            Else
                Return
            End If
        End If

        Dim validtimestep As Boolean

        ' Stations whose name contains an underscore are left out of the check.
        validtimestep = IsValidTimestep(True)

        ' Any sensor with more than one value and a step below 3600 blocks the export: the message
        ' is logged and thrown, and Update catches it and logs it again.
        If Not validtimestep Then
            Dim badSensors As List(Of String)
            badSensors = GetListOfSensorsWithTimestepsSmallerThan3600()
            Dim message As String = String.Format("Dataset contains one or more sensors with timestep < 3600. Info: Dataset='{0}', Group='{1}', App='{2}'.", Me.Description, Me.Groupe.Name, Me.Groupe.DataBase.Description)
            ExecutionVariables.logger.ErrorText(message)
            Throw New Exception(message)
        Else
            FontoExporter.Export(Me)
        End If
    End Sub

    ''' <summary>
    ''' Three database descriptions skip the check. "selvefen-step" also prunes stations first.
    ''' Update saves before this runs, so the pruning affects only the data in memory, not the file
    ''' just written.
    ''' </summary>
    Private Function IsValidTimestep(skipStationNamesWithUnderscore As Boolean) As Boolean

        If Me.Groupe.DataBase.Description = "belvara" Then
            Return True
        End If
        If Me.Groupe.DataBase.Description = "selvefen-mesure" Then
            Return True
        End If

        If Me.Groupe.DataBase.Description = "selvefen-step" Then
            Me.KeepOnlyComparateurAndMeteoInDatasetToExportToFonto()
            Return True
        End If

        ' Uses Stations, so a dataset that is not in memory is loaded here.
        For Each station As Station In Me.Stations

            If skipStationNamesWithUnderscore AndAlso station.Name.Contains("_") Then
                Continue For
            End If

            For Each sensor As Sensor In station.Sensors


                If sensor.Values Is Nothing Then
                    Continue For
                Else
                    ' A sensor with one value or none has no meaningful step and passes; the first
                    ' offending sensor ends the check.
                    If sensor.Values.Count > 1 And sensor.TimeStep < 3600 Then
                        Return False
                    Else
                        Continue For
                    End If
                End If
            Next
        Next

        Return True
    End Function

    ''' <summary>
    ''' Walks backwards so that removing a station does not shift the stations still to visit. Names
    ''' containing "|22" or "|20" are kept, and every other station is removed from the dataset in
    ''' memory.
    ''' </summary>
    Private Sub KeepOnlyComparateurAndMeteoInDatasetToExportToFonto()
        For i As Integer = Me.Stations.Count - 1 To 0 Step -1
            If Me.Stations(i).Name.Contains("|22") Or Me.Stations(i).Name.Contains("|20") Then
                Continue For
            End If
            Me.Stations.Remove(Me.Stations(i))
        Next
    End Sub

    ''' <summary>
    ''' Returns "station;sensor" entries using the same count and step test as IsValidTimestep, but
    ''' over every station, underscore names included.
    ''' </summary>
    Private Function GetListOfSensorsWithTimestepsSmallerThan3600() As List(Of String)

        Dim result As New List(Of String)
        For Each station As Station In Me.Stations
            For Each sensor As Sensor In station.Sensors
                If sensor.Values.Count > 1 And sensor.TimeStep < 3600 Then
                    result.Add(String.Format("{0};{1}", station.Name, sensor.Description))
                End If
            Next
        Next
        Return result
    End Function


    ''' <summary>
    ''' The back-references from sensors to their station and from sensor lists to their station are
    ''' cut only when data is loaded. The list itself is always emptied and unlinked, and the
    ''' dataset marked not in memory; readers call this first and then set mStations.DataSet again.
    ''' </summary>
    Friend Sub Clear()
        If mIsInMemory Then
            For Each station As Station In mStations
                For Each sensor As Sensor In station.Sensors
                    sensor.Station = Nothing
                Next
                station.Sensors.Close()
                station.Sensors.Station = Nothing
            Next

        End If
        mStations.DataSet = Nothing
        mStations.Clear()
        mIsInMemory = False
    End Sub

    Public Sub SortStations()
        Dim DS As DataSet
        ' The sorted copy is a separate dataset named "<description> sorted", added to the same
        ' group and saved through Update; this dataset is left unchanged.
        DS = New DataSet(Me.Description & " sorted", Now, Now)
        Me.Groupe.DataSets.Add(DS, True)
        Dim list As List(Of String)
        list = New List(Of String)
        For Each station As Station In Me.Stations
            list.Add(station.Name)
        Next
        list.Sort()
        Dim dStat As Station
        Dim index As Integer = 0
        For Each nom As String In list
            ' Stations of the same name follow one another, each found after the one before.
            If dStat IsNot Nothing AndAlso dStat.Name = nom Then index += 1 Else index = 0
            ' Example: names B, A, B sort to A, B, B, and the indexes used are 0, 0 and 1, so each
            ' B station is copied once.
            dStat = Me.Stations.Find(nom, index)
            DS.Stations.Add(dStat.Clone)

        Next
        ' Update runs the full save path for the new dataset, including the SQL wait and a
        ' possible Fonto export.
        DS.Update()
    End Sub

    ''' <summary>
    ''' Reads the text schema written by ExportSchema and adds any station or sensor it names that
    ''' this dataset lacks; existing ones are left as they are. Errors are returned as text starting
    ''' with "Erreur de validation du schéma" instead of being thrown, and "OK" means success.
    ''' </summary>
    Public Function ValidateSchema(ByVal SchemaFileName As String) As String
        Dim frmProgress As New frmSuivi
        frmProgress.ProgressBar1.Maximum = 100
        Application.DoEvents()
        frmProgress.Show()
        Try
            Dim Stats As Stations = Stations()
            Using FStream As New FileStream(SchemaFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim tempData() As String
                Dim Separators() As Char = ",".ToCharArray()
                Dim Reader As New StreamReader(FStream)
                Dim header As String
                Dim Percent As Single
                header = Reader.ReadLine
                Dim nStat As Integer
                ' A file with any other first line is not read, yet the method still returns "OK".
                If header = "VELRARO DataSet Schema" Then
                    nStat = CInt(Reader.ReadLine)
                    For i As Integer = 0 To nStat - 1
                        Percent = CSng(100 * (i + 1) / nStat)
                        frmProgress.Title = "ValidatingSchema @ " & String.Format("{0:0.00}%", Percent)
                        frmProgress.ProgressBar1.Value = CInt(Percent)
                        Application.DoEvents()
                        frmProgress.Refresh()
                        tempData = Reader.ReadLine.Split(Separators)
                        ' Five fields mean the station name itself contained one comma, so the
                        ' first two fields are joined back. Example: "Gare, Nord,1,2,3" splits
                        ' into five fields and gives the name "Gare, Nord" with x, y and z of 1, 2
                        ' and 3.
                        If tempData.Length = 5 Then
                            tempData(0) = tempData(0) & "," & tempData(1)
                            tempData(1) = tempData(2)
                            tempData(2) = tempData(3)
                            tempData(3) = tempData(4)
                        End If
                        Dim temp As Single
                        ' Z is parsed leniently and becomes 0 on bad text, while x and y go
                        ' through CSng and throw.
                        Single.TryParse(tempData(3), temp)
                        ' Stations match on name and all three coordinates, so a station whose
                        ' coordinates changed in the schema is added as a new one.
                        Dim S As Station = Stats.Find(tempData(0), CSng(tempData(1)), CSng(tempData(2)), temp)
                        If S Is Nothing Then
                            S = New Station(tempData(0), CSng(tempData(1)), CSng(tempData(2)), temp)
                            Stats.Add(S)
                        End If
                        Dim n As Integer = CInt(Reader.ReadLine())
                        ' One schema object is refilled from each sensor line. Sensors are matched
                        ' against it, and only unmatched ones are created by SensorFactory.
                        Dim Sensor As New SensorSchemaData
                        For j As Integer = 0 To n - 1
                            Sensor.FromString(Reader.ReadLine)
                            Dim CSen As Sensor = S.Sensors.Find(Sensor)
                            If CSen Is Nothing Then
                                Dim factory As New SensorFactory
                                CSen = factory.CreateNew(Sensor)
                                S.Sensors.Add(CSen)
                            End If
                        Next
                    Next

                End If
                Reader.Close()
            End Using
            Return "OK"
        Catch ex As Exception
            Return "Erreur de validation du schéma : " & ex.Message & ex.StackTrace
        Finally
            frmProgress.Close()
            frmProgress.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Copies the layout of another dataset, matching stations by name and coordinates and sensors
    ''' by description. New sensors are empty measured sensors with the source's description,
    ''' category and unit; no values are copied.
    ''' </summary>
    Public Function ValidateSchemaFromDS(ByVal DSSource As DataSet) As String
        Try
            Dim Stats As Stations
            Stats = Stations()

            Dim CountSensor As Integer
            CountSensor = 0

            For i As Integer = 0 To DSSource.Stations.Count - 1
                Dim sSta As Station = DSSource.Stations(i)
                Dim dSta As Station
                dSta = Stats.Find(sSta.Name, sSta.X, sSta.Y, sSta.Z)
                If dSta Is Nothing Then
                    dSta = New Station(sSta.Name, sSta.X, sSta.Y, sSta.Z)
                    Stats.Add(dSta)
                End If

                For j As Integer = 0 To sSta.Sensors.Count - 1
                    Dim sSen As Sensor = sSta.Sensors(j)
                    Dim dSen As Sensor
                    dSen = dSta.Sensors.Find(sSen.Description)
                    If dSen Is Nothing Then
                        dSen = New MeasuredSensor(sSen.Description, sSen.Category, sSen.Unit)
                        dSta.Sensors.Add(dSen)
                    End If
                Next
            Next

            Return "OK"
        Catch ex As Exception
            Return "Erreur de validation du schéma : " & ex.Message & ex.StackTrace
        End Try
    End Function

    ''' <summary>
    ''' Reads the XML layout written by saveSchemaToXML. Each station needs name, x, y, z and a
    ''' sensors element whose children each have a description; category, unit and interpolationMode
    ''' are read only for sensors not yet present.
    ''' </summary>
    Public Sub ValidateSchemaFromXML(ByVal SchemaFileName As String)

        Dim frmProgress As New frmSuivi
        frmProgress.ProgressBar1.Maximum = 100
        Application.DoEvents()
        frmProgress.Show()
        ' Stations loads the dataset first if it is on disk, so the schema is merged into the
        ' existing data.
        Dim Stats As Stations = Me.Stations()
        Dim xmlDoc As New Xml.XmlDocument
        Dim StationNodes As Xml.XmlNodeList

        xmlDoc.Load(SchemaFileName)
        StationNodes = xmlDoc.GetElementsByTagName("station")
        For i As Integer = 0 To StationNodes.Count - 1
            Dim Percent As Single
            Percent = CSng(100 * (i + 1) / StationNodes.Count)
            frmProgress.Title = "ValidatingSchema @ " & String.Format("{0:0.00}%", Percent)
            frmProgress.ProgressBar1.Value = CInt(Percent)
            Application.DoEvents()
            Dim station As Xml.XmlNode
            station = StationNodes(i)
            'CreateStation
            Dim DasName As String = station("name").ChildNodes(0).Value
            ' Coordinates use CSng with the current culture, the same culture CStr used in
            ' saveSchemaToXML, so a schema round-trips under one machine's settings.
            Dim DasX As Single = CSng(station("x").ChildNodes(0).Value)
            Dim DasY As Single = CSng(station("y").ChildNodes(0).Value)
            Dim DasZ As Single = CSng(station("z").ChildNodes(0).Value)
            Dim sStation As Station
            sStation = Stats.Find(DasName, DasX, DasY, DasZ)
            If sStation Is Nothing Then
                sStation = New Station(DasName, DasX, DasY, DasZ)
                Stats.Add(sStation)
            End If

            ' CreateSensors
            Dim Sensors As Xml.XmlNode
            Sensors = station("sensors")
            For j As Integer = 0 To Sensors.ChildNodes.Count - 1
                Dim Sensor As Xml.XmlNode = Sensors.ChildNodes(j)
                Dim DasDescription As String = Sensor("description").ChildNodes(0).Value

                Dim DasSensor As Sensor
                DasSensor = sStation.Sensors.Find(DasDescription)
                If DasSensor Is Nothing Then
                    Dim DasCategory As String = Sensor("category").ChildNodes(0).Value
                    Dim DasUnit As String = Sensor("unit").ChildNodes(0).Value
                    Dim DasInterpolationMode As String = Sensor("interpolationMode").ChildNodes(0).Value
                    Dim DasCategoryEnum As SensorCategoryEnum
                    Dim DasUnitEnum As SensorUnitEnum
                    Dim DasInterpolationModeEnum As SensorInterpolationModeEnum
                    Try
                        ' Enum names must match exactly as ToString wrote them in saveSchemaToXML;
                        ' on failure, the new exception names the sensor, the station and the
                        ' file.
                        DasCategoryEnum = CType([Enum].Parse(GetType(SensorCategoryEnum), DasCategory), SensorCategoryEnum)
                        DasUnitEnum = CType([Enum].Parse(GetType(SensorUnitEnum), DasUnit), SensorUnitEnum)
                        DasInterpolationModeEnum = CType([Enum].Parse(GetType(SensorInterpolationModeEnum), DasInterpolationMode), SensorInterpolationModeEnum)
                    Catch ex As Exception
                        Throw New Exception("Error trying to parse Enums from XML in Sensor '" & DasDescription & "' in station '" & DasName & "' at " & SchemaFileName & " : " & vbLf & ex.ToString)
                    End Try
                    DasSensor = New MeasuredSensor(DasDescription, DasCategoryEnum, DasUnitEnum, DasInterpolationModeEnum)
                    sStation.Sensors.Add(DasSensor)
                Else
                    Continue For
                End If
            Next
        Next
        Me.IsInMemory = True
        frmProgress.Close()
        frmProgress.Dispose()
    End Sub


    ''' <summary>
    ''' Writes document &gt; header, then stations, each with name, x, y, z, stationCode and
    ''' sensors, and each sensor with description, category, unit, interpolationMode and sensorCode.
    ''' The header, and the per-station offset, lastDate and lastValue, come from the two update
    ''' helpers.
    ''' </summary>
    Public Sub saveSchemaToXML(ByVal SchemaFileName As String)
        Dim WriteSensorCode As Boolean = True
        Dim WriteStationCode As Boolean = True

        Dim Stats As Stations = Me.Stations()

        Dim xmlDoc As New Xml.XmlDocument
        Dim xmlDec As Xml.XmlDeclaration
        xmlDec = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", String.Empty)

        Dim docNode As Xml.XmlNode
        docNode = xmlDoc.CreateElement("document")
        xmlDoc.AppendChild(docNode)
        updateSensorHeadersInXML(xmlDoc, docNode)

        Dim staNode As Xml.XmlNode
        staNode = xmlDoc.CreateElement("stations")
        docNode.AppendChild(staNode)

        For i As Integer = 0 To Stats.Count - 1
            Dim sta As Station = Stats(i)
            Dim staNodeToSave As Xml.XmlNode
            staNodeToSave = xmlDoc.CreateElement("station")
            staNode.AppendChild(staNodeToSave)

            ' name must stay the first child of station, and description the first child of
            ' sensor, because updateSensorInfoInXML finds them by position.
            appendElemAndValue(xmlDoc, staNodeToSave, "name", sta.Name)
            appendElemAndValue(xmlDoc, staNodeToSave, "x", CStr(sta.X))
            appendElemAndValue(xmlDoc, staNodeToSave, "y", CStr(sta.Y))
            appendElemAndValue(xmlDoc, staNodeToSave, "z", CStr(sta.Z))

            If WriteStationCode Then
                appendElemAndValue(xmlDoc, staNodeToSave, "stationCode", "-")
            End If

            Dim senNode As Xml.XmlNode
            senNode = xmlDoc.CreateElement("sensors")
            staNodeToSave.AppendChild(senNode)

            For j As Integer = 0 To sta.Sensors.Count - 1
                Dim sensor As Sensor = sta.Sensors(j)
                Dim senNodeToSave As Xml.XmlNode
                senNodeToSave = xmlDoc.CreateElement("sensor")
                senNode.AppendChild(senNodeToSave)

                appendElemAndValue(xmlDoc, senNodeToSave, "description", sensor.Description)
                appendElemAndValue(xmlDoc, senNodeToSave, "category", sensor.Category.ToString)
                appendElemAndValue(xmlDoc, senNodeToSave, "unit", sensor.Unit.ToString)
                appendElemAndValue(xmlDoc, senNodeToSave, "interpolationMode", sensor.InterpolationMode.ToString)

                If WriteSensorCode Then
                    appendElemAndValue(xmlDoc, senNodeToSave, "sensorCode", "-")
                End If
            Next
        Next

        ' Runs after the stations element is complete, since it walks the station elements already
        ' in the document.
        updateSensorInfoInXML(xmlDoc)
        xmlDoc.Save(SchemaFileName)
    End Sub

    ''' <summary>
    ''' For each station element, looks the station up by name and replaces its offset element.
    ''' Then, for each sensor element found by description, it replaces lastDate and lastValue, so
    ''' running it again on a saved file does not duplicate them.
    ''' </summary>
    Private Sub updateSensorInfoInXML(ByRef xmlDoc As Xml.XmlDocument)
        Dim Stats As Stations = Me.Stations()
        Dim stationNodes As Xml.XmlNodeList
        stationNodes = xmlDoc.GetElementsByTagName("station")


        For nodeIndex As Integer = 0 To stationNodes.Count - 1

            Dim stationName As String
            ' ChildNodes(0) of the station is its name element. This relies on saveSchemaToXML
            ' writing "name" first.
            stationName = stationNodes(nodeIndex).ChildNodes(0).ChildNodes(0).Value
            Dim sensorNodes As Xml.XmlNodeList = stationNodes(nodeIndex).Item("sensors").ChildNodes

            Dim sta As Station
            ' The lookup is by name only, so the station has to exist in this dataset.
            sta = Me.Stations.Find(stationName)

            Dim sOffset As Xml.XmlNode
            sOffset = stationNodes(nodeIndex).Item("offset")
            If Not sOffset Is Nothing Then
                stationNodes(nodeIndex).RemoveChild(sOffset)
            End If
            appendElemAndValue(xmlDoc, stationNodes(nodeIndex), "offset", CStr(sta.Offset))


            For j As Integer = 0 To sensorNodes.Count - 1
                Dim sen As Sensor = sta.Sensors.Find(sensorNodes(j).ChildNodes(0).ChildNodes(0).Value)
                If sen IsNot Nothing Then

                    Dim sLastDate As Xml.XmlNode
                    sLastDate = sensorNodes(j).Item("lastDate")
                    If Not sLastDate Is Nothing Then
                        sensorNodes(j).RemoveChild(sLastDate)
                    End If

                    Dim sLastValue As Xml.XmlNode
                    sLastValue = sensorNodes(j).Item("lastValue")
                    If Not sLastValue Is Nothing Then
                        sensorNodes(j).RemoveChild(sLastValue)
                    End If

                    ' An empty sensor gets "-" for both fields.
                    If sen.Count > 0 Then
                        appendElemAndValue(xmlDoc, sensorNodes(j), "lastDate", CStr(sen.LastTime))
                        appendElemAndValue(xmlDoc, sensorNodes(j), "lastValue", CStr(sen.LastValue))
                    Else
                        appendElemAndValue(xmlDoc, sensorNodes(j), "lastDate", "-")
                        appendElemAndValue(xmlDoc, sensorNodes(j), "lastValue", "-")
                    End If

                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds document/header/sensorsInfos with one entry per distinct sensor description across
    ''' all stations. Each entry gives how many sensors carry the description, how many of them are
    ''' empty, the earliest and latest of their first and last times, and an average spacing in
    ''' minutes.
    ''' </summary>
    Private Sub updateSensorHeadersInXML(ByRef xmlDoc As Xml.XmlDocument, ByRef documentNode As Xml.XmlNode)
        Dim Stats As Stations = Me.Stations()


        'remove header
        Dim sHeader As Xml.XmlNode
        sHeader = documentNode.Item("header")
        If Not sHeader Is Nothing Then
            documentNode.RemoveChild(sHeader)
        End If

        'add header
        sHeader = xmlDoc.CreateElement("header")
        documentNode.AppendChild(sHeader)
        Dim xmlNodeSensorsInfos As Xml.XmlNode
        xmlNodeSensorsInfos = xmlDoc.CreateElement("sensorsInfos")
        sHeader.AppendChild(xmlNodeSensorsInfos)


        ' The first pass collects distinct descriptions in first-seen order; the arrays below are
        ' indexed by position in this list.
        Dim sensorsNames As New List(Of String)

        For nodeIndex As Integer = 0 To Stats.Count - 1
            Dim sta As Station = Stats(nodeIndex)
            For j As Integer = 0 To sta.Sensors.Count - 1
                Dim sen As Sensor = sta.Sensors(j)
                If Not sensorsNames.Contains(sen.Description) Then
                    sensorsNames.Add(sen.Description)
                End If
            Next
        Next

        Dim sensorsDates(sensorsNames.Count - 1) As List(Of DateTime)
        Dim sensorsTimesteps(sensorsNames.Count - 1) As List(Of Single)
        Dim sensorsCount(sensorsNames.Count - 1) As Integer
        Dim sensorsWithValues(sensorsNames.Count - 1) As Integer

        sensorsCount.Initialize()
        sensorsWithValues.Initialize()

        For j As Integer = 0 To sensorsNames.Count - 1
            sensorsDates(j) = New List(Of DateTime)
            sensorsTimesteps(j) = New List(Of Single)
        Next

        For nodeIndex As Integer = 0 To Stats.Count - 1
            Dim sta As Station = Stats(nodeIndex)
            For j As Integer = 0 To sta.Sensors.Count - 1
                Dim sen As Sensor = sta.Sensors(j)
                For senNameIndex As Integer = 0 To sensorsNames.Count - 1
                    If sen.Description = sensorsNames(senNameIndex) Then
                        sensorsCount(senNameIndex) += 1
                        If sen.Count = 0 Then
                            Continue For
                        End If
                        sensorsWithValues(senNameIndex) += 1
                        ' Only the first and last time of each sensor are collected, with
                        ' duplicates skipped; after sorting, the first and last entries give the
                        ' overall range.
                        If Not sensorsDates(senNameIndex).Contains(sen(sen.Count - 1)) Then
                            sensorsDates(senNameIndex).Add(sen(sen.Count - 1))
                        End If
                        If Not sensorsDates(senNameIndex).Contains(sen(0)) Then
                            sensorsDates(senNameIndex).Add(sen(0))
                        End If
                        Dim ts As TimeSpan
                        ts = sen(sen.Count - 1) - sen(0)
                        Dim f As Single
                        ' Spacing is the span in minutes divided by the value count. Example: 25
                        ' hourly values span 1440 minutes, giving 57.6. The frequency element
                        ' shows the average of these figures over the sensors, for example "57.600
                        ' min".
                        f = CSng(ts.TotalMinutes / sen.Count)
                        sensorsTimesteps(senNameIndex).Add(f)
                    End If
                Next
            Next
        Next

        For senNameIndex As Integer = 0 To sensorsNames.Count - 1
            Dim xmlNodeSensorInfo As Xml.XmlNode
            xmlNodeSensorInfo = xmlDoc.CreateElement("sensorsInfo")
            xmlNodeSensorsInfos.AppendChild(xmlNodeSensorInfo)


            sensorsDates(senNameIndex).Sort()

            appendElemAndValue(xmlDoc, xmlNodeSensorInfo, "description", sensorsNames(senNameIndex))
            appendElemAndValue(xmlDoc, xmlNodeSensorInfo, "count", CStr(sensorsCount(senNameIndex)))
            ' The empty count is the number of sensors carrying the description minus those with
            ' at least one value.
            appendElemAndValue(xmlDoc, xmlNodeSensorInfo, "empty", CStr(sensorsCount(senNameIndex) - sensorsWithValues(senNameIndex)))
            ' Without any non-empty sensor the dates list is empty, and "-" is written instead of
            ' calling Average on an empty list.
            If sensorsDates(senNameIndex).Count > 0 Then
                appendElemAndValue(xmlDoc, xmlNodeSensorInfo, "firstDate", dateToString(sensorsDates(senNameIndex)(0)))
                appendElemAndValue(xmlDoc, xmlNodeSensorInfo, "lastDate", dateToString(sensorsDates(senNameIndex)(sensorsDates(senNameIndex).Count - 1)))
                appendElemAndValue(xmlDoc, xmlNodeSensorInfo, "frequency", String.Format("{0:0.000}", sensorsTimesteps(senNameIndex).Average) & " min")
            Else
                appendElemAndValue(xmlDoc, xmlNodeSensorInfo, "firstDate", "-")
                appendElemAndValue(xmlDoc, xmlNodeSensorInfo, "lastDate", "-")
                appendElemAndValue(xmlDoc, xmlNodeSensorInfo, "frequency", "-")
            End If
        Next

        sensorsNames.Clear()
        sensorsDates = Nothing
        sensorsTimesteps = Nothing
        sensorsCount = Nothing
        sensorsWithValues = Nothing
    End Sub

    ''' <summary>
    ''' Text schema: the header line, the station count, then for each station a "name,x,y,z" line,
    ''' its sensor count and one SchemaData line per sensor, which is what ValidateSchema reads. The
    ''' file is UTF-16, and the StreamReader in ValidateSchema detects this from the byte order
    ''' mark.
    ''' </summary>
    Public Sub ExportSchema(ByVal SchemaFileName As String)
        Try
            Using IOStream As New FileStream(SchemaFileName, FileMode.Create, FileAccess.Write, FileShare.Read)
                Dim Writer As New StreamWriter(IOStream, New System.Text.UnicodeEncoding())
                Writer.WriteLine("VELRARO DataSet Schema")
                Writer.WriteLine(Me.Stations.Count)
                For Each Station As Station In Stations
                    Dim temp(3) As String
                    temp(0) = Station.Name
                    ' Coordinates use ToString with the current culture; ValidateSchema reads them
                    ' back with CSng, which uses the same culture.
                    temp(1) = Station.X.ToString
                    temp(2) = Station.Y.ToString
                    temp(3) = Station.Z.ToString
                    Writer.WriteLine(String.Join(",", temp))
                    Writer.WriteLine(Station.Sensors.Count)
                    For Each Sensor As Sensor In Station.Sensors
                        Writer.WriteLine(Sensor.SchemaData.ToString)
                    Next
                Next
                Writer.Close()
            End Using
        Catch ex As Exception
            ' The original exception is replaced by one whose message also carries the stack trace
            ' text.
            Throw New Exception(ex.Message & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Format: station count, then for each station its name and sensor count. Each sensor follows
    ''' with its description, value count and one "date,value" line per value, the value with a "."
    ''' decimal point whatever the culture. ImportFromText reads this layout.
    ''' </summary>
    Public Sub ExportToText(ByVal TextFileName As String)
        Try
            Using IOStream As New FileStream(TextFileName, FileMode.Create, FileAccess.Write, FileShare.Read)
                Dim Writer As New StreamWriter(IOStream)
                Writer.WriteLine(Me.Stations.Count)
                For Each Station As Station In Stations
                    Writer.WriteLine(Station.Name)
                    Writer.WriteLine(Station.Sensors.Count)
                    For Each Sensor As Sensor In Station.Sensors
                        Writer.WriteLine(Sensor.Description)
                        Writer.WriteLine(Sensor.Count)
                        For i As Integer = 0 To Sensor.Count - 1
                            ' Sensor(i) is the time of value i and is written in the current
                            ' culture's date format, which ImportFromText parses back with
                            ' DateTime.TryParse.
                            Writer.WriteLine(Sensor(i).ToString & "," & Sensor.Values(i).ToString(Globalization.CultureInfo.InvariantCulture))
                        Next
                    Next
                Next
                Writer.Close()
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the ExportToText layout back into sensors that already exist. Unknown stations and
    ''' sensors are skipped by consuming their lines, so the reader stays in step with the file.
    ''' </summary>
    Public Sub ImportFromText(ByVal TextFileName As String)
        Try
            Dim Separators(1) As Char
            Separators(0) = ","c
            Separators(1) = Chr(9)
            Using IOStream As New FileStream(TextFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim Reader As New StreamReader(IOStream)
                Dim NumStations As Integer
                NumStations = CInt(Reader.ReadLine)
                For i As Integer = 0 To NumStations - 1
                    Dim StationName As String
                    ' Leading and trailing commas and tabs are trimmed, so names padded with
                    ' separators still match.
                    StationName = Reader.ReadLine.Trim(Separators)
                    Dim Station As Station
                    Station = Stations.Find(StationName)
                    If Not Station Is Nothing Then
                        Dim NumSensors As Integer
                        NumSensors = CInt(Reader.ReadLine)
                        For j As Integer = 0 To NumSensors - 1
                            Dim SenName As String
                            SenName = Reader.ReadLine.Trim(Separators)
                            Dim Sensor As Sensor
                            Sensor = Station.Sensors.Find(SenName)
                            If Not Sensor Is Nothing Then
                                ' A matched sensor is cleared and sized for the announced count
                                ' before it is refilled.
                                Sensor.Clear()
                                Dim Total As Integer
                                Total = CInt(Reader.ReadLine)
                                Sensor.init(Total)
                                For k As Integer = 0 To Total - 1
                                    ' A value may be separated from its date by a comma or a tab,
                                    ' and the number is parsed with "." as the decimal point.
                                    Dim temps() As String = Reader.ReadLine.Split(Separators)
                                    Dim ddate As DateTime
                                    Dim Value As Single
                                    If DateTime.TryParse(temps(0), ddate) Then
                                        If Single.TryParse(temps(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Value) Then
                                            ' The first line sets FirstTime and the second sets
                                            ' TimeStep from their difference: 00:00 then 01:00
                                            ' gives 3600. Lines whose date or value fails to parse
                                            ' are read but skipped.
                                            If k = 0 Then Sensor.FirstTime = ddate
                                            If k = 1 Then Sensor.TimeStep = CInt(ddate.Subtract(Sensor.FirstTime).TotalSeconds)
                                            Sensor.AddOrReplace(ddate, Value)
                                        End If
                                    End If
                                Next
                            Else
                                Dim Total As Integer
                                Total = CInt(Reader.ReadLine)
                                For k As Integer = 0 To Total - 1
                                    Reader.ReadLine()
                                Next
                            End If

                        Next
                    Else
                        ' For an unknown station, its sensor count and each sensor's name, value
                        ' count and value lines are read and discarded.
                        Dim NumSensors As Integer
                        NumSensors = CInt(Reader.ReadLine)
                        For j As Integer = 0 To NumSensors - 1
                            Reader.ReadLine()
                            Dim Total As Integer
                            Total = CInt(Reader.ReadLine)
                            For k As Integer = 0 To Total - 1
                                Reader.ReadLine()
                            Next
                        Next
                    End If

                Next
                Reader.Close()
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' The binary is stored inside the zip under a fixed entry name.
    ''' </summary>
    Private Sub WriteZippedBinary(ByVal myfullfilename As String)
        CompressStreamToZip("velraro_binary_file.xbin", myfullfilename)
    End Sub

    Public Sub CompressStreamToZip(nameOfFileInsideZip As String, outputFileFullPath As String)

        ' The output is deleted first, so the package is always written from scratch.
        If File.Exists(outputFileFullPath) Then File.Delete(outputFileFullPath)


        Dim zipFile As Package
        zipFile = Package.Open(outputFileFullPath, FileMode.OpenOrCreate, FileAccess.ReadWrite)

        Dim zipStream As Stream = ZipController.GetZipWriteStream(zipFile, nameOfFileInsideZip)


        Dim WriteAsSingle As Boolean = True
        ' The whole binary is written to memory first and then copied into the zip entry in one
        ' write.
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)

        WriteBinaryStream(bw, WriteAsSingle)

        Try

            Dim ba(CInt(ms.Length - 1)) As Byte
            ms.Position = 0
            ms.Read(ba, 0, CInt(ms.Length))

            bw.Close()
            bw.Dispose()
            bw = Nothing

            ms.Close()
            ms.Dispose()
            ms = Nothing


            zipStream.Position = 0
            zipStream.Write(ba, 0, ba.Length)

        Catch ex As Exception
            ' The package is closed and the error goes on, so Save keeps the original file.
            zipFile.Close()
            Throw
        End Try

        zipFile.Close()

    End Sub
    ''' <summary>
    ''' FileMode.OpenOrCreate does not truncate: writing over a longer existing file leaves its old
    ''' tail after the new data.
    ''' </summary>
    Public Sub WriteBinaryFile(ByVal MyFullFileName As String)
        Using IOStream As New FileStream(MyFullFileName, FileMode.OpenOrCreate, FileAccess.Write, FileShare.Read)
            Dim Writer As New BinaryWriter(IOStream)
            Dim WriteAsSingle As Boolean = True
            WriteBinaryStream(Writer, WriteAsSingle)
            Writer.Close()
            Writer = Nothing
            IOStream.Close()
            IOStream.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' A path containing ".zip" (case-sensitive) is written as a zip package; any other path gets
    ''' the raw binary.
    ''' </summary>
    Private Sub Create(ByVal MyFullFileName As String)
        If MyFullFileName.Contains(".zip") Then
            WriteZippedBinary(MyFullFileName)
        Else
            WriteBinaryFile(MyFullFileName)
        End If
    End Sub

    ''' <summary>
    ''' Binary layout: GUID, computer name, user name, time as Int64 from ToBinary, version and
    ''' station count; then, for each station, name, code, concern, x, y, z, key, sensor count and
    ''' each sensor through SensorFactory. ReadFromStream and Search read the same order. Floating
    ''' values are Single or Double depending on WriteAsSingle, and the reader must make the same
    ''' choice.
    ''' </summary>
    Public Sub WriteBinaryStream(ByRef binaryWriter As BinaryWriter, ByVal WriteAsSingle As Boolean)

        ' A new GUID is generated on every write, so each saved file carries a fresh identity.
        mGuid = Guid.NewGuid.ToString
        binaryWriter.Write(mGuid)
        binaryWriter.Write(My.Computer.Name)
        binaryWriter.Write(My.User.Name)
        binaryWriter.Write(Now.ToBinary)
        ' Version 1.004 marks the constant-time-step sensor layout and 1.003 the other layout;
        ' ReadFromStream turns ConstantTimeStep on for 1.004 or later.
        If ConstantTimeStep Then
            mVersion = 1.004F
        Else
            mVersion = 1.003F
        End If
        If WriteAsSingle Then
            binaryWriter.Write(mVersion)
        Else
            binaryWriter.Write(CDbl(mVersion))
        End If
        binaryWriter.Write(mStations.Count)

        ' The progress form is created in every mode so it can be closed at the end, but it is
        ' shown only outside console mode.
        Dim frmProgress As New frmSuivi
        If Not isModeConsole Then
            frmProgress.ProgressBar1.Maximum = 100
            Application.DoEvents()
            frmProgress.Show()
        End If

        For StatNum As Integer = 0 To mStations.Count - 1
            Dim Station As Station = mStations(StatNum)
            frmProgress.Title = "Writing:'" & Description & "'@" & String.Format("{0:0.0%}", StatNum / mStations.Count) & MemStatus()
            frmProgress.ProgressBar1.Value = CInt(100 * StatNum / mStations.Count)
            Application.DoEvents()
            frmProgress.Refresh()

            binaryWriter.Write(Station.Name)
            binaryWriter.Write(Station.Code)
            binaryWriter.Write(Station.Concern)
            If WriteAsSingle Then
                binaryWriter.Write(Station.X)
                binaryWriter.Write(Station.Y)
                binaryWriter.Write(Station.Z)
            Else
                binaryWriter.Write(CDbl(Station.X))
                binaryWriter.Write(CDbl(Station.Y))
                binaryWriter.Write(CDbl(Station.Z))
            End If
            binaryWriter.Write(Station.Key)
            Dim Sensors As Sensors
            Sensors = Station.Sensors
            binaryWriter.Write(Sensors.Count)
            Dim factory As New SensorFactory
            For Each sensor As Sensor In Sensors
                factory.Write(binaryWriter, sensor, WriteAsSingle, Me.ConstantTimeStep)
            Next
        Next
        frmProgress.Close()
        frmProgress.Dispose()
    End Sub

    ''' <summary>
    ''' Writes only when the data is in memory; a dataset that was never loaded has nothing to
    ''' write, and its file is left as it is.
    ''' </summary>
    Friend Sub Save()

        Try
            If mIsInMemory Then
                ' Runs first, so that FullFileName below already reflects a .newFS file renamed to
                ' .single.
                ConvertOldFileFormat()

                Dim fi As New FileInfo(FullFileName)
                If Not fi.Exists Then
                    Create(FullFileName)
                Else
                    ' An existing file is replaced through a sibling "<full path>_BACKUP": the new
                    ' data is written there, the original is deleted, and the copy is renamed to
                    ' the file name with ':' replaced. If writing the copy throws, the original is
                    ' still intact.
                    Dim copyFullFileName As String
                    copyFullFileName = FullFileName + "_BACKUP"
                    Create(copyFullFileName)
                    fi.Delete()
                    fi = Nothing
                    My.Computer.FileSystem.RenameFile(copyFullFileName, ReplaceDatasetCharacters(Me.FileName))

                    ' The rename target is built from FileName, while FullFileName may be built
                    ' from Description, so this check confirms the two agree; otherwise the error
                    ' names the backup to rename by hand.
                    Dim fi2 As New FileInfo(FullFileName)
                    If Not fi2.Exists Then
                        Throw New Exception("Problème d'ecriture du DS " & Description & ". Possiblement il faut renommer " & copyFullFileName & " à " & Me.FileName)
                    End If


                End If
            End If
        Catch ex As Exception
            ' Every error is rethrown as a new exception carrying the message and stack trace
            ' text.
            Throw New Exception(ex.Message & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' A .newFS file is renamed to .single in the same folder, and the dataset is switched to the
    ''' constant-time-step layout, so the following write produces version 1.004.
    ''' </summary>
    Private Sub ConvertOldFileFormat()
        If FullFileName.Contains(".newFS") Then
            ConstantTimeStep = True
            mVersion = 1.004F

            Dim fi As New FileInfo(FullFileName)
            Dim directoryName As String
            directoryName = fi.Directory.FullName
            Dim newName As String
            newName = mFileName.Replace(".newFS", ".single")

            Dim newFullName As String
            newFullName = IO.Path.Combine(directoryName, newName)
            ' Rename is the Visual Basic FileSystem.Rename, which moves the file. It runs before
            ' mFileName changes because FullFileName still has to point to the old name.
            Rename(FullFileName, newFullName)
            mFileName = newName
        End If
    End Sub

    ''' <summary>
    ''' Stores the given dates, writes the database XML next to the .velraro file, and copies it to
    ''' webXmlPath when exactly one such element exists and is not "-". Returns that path or
    ''' Nothing.
    ''' </summary>
    Private Function updateVelraroXmlElems(ByVal minDate As DateTime, ByVal maxDate As DateTime, ByVal lastUpdate As DateTime) As String
        Me.FirstDate = minDate
        Me.LastDate = maxDate
        Me.LastUpdate = lastUpdate

        Dim copiedPath As String = Nothing
        Dim xmlFullFileName As String
        ' If FileName contains no lowercase ".velraro", the XML path is the same as the database file
        ' name.
        xmlFullFileName = Me.Groupe.DataBase.FileName.Replace(".velraro", ".xml")
        Me.Groupe.DataBase.saveXml(xmlFullFileName)

        Dim tempDoc As New Xml.XmlDocument
        tempDoc.Load(xmlFullFileName)

        Dim tempNodes As Xml.XmlNodeList
        tempNodes = tempDoc.GetElementsByTagName("webXmlPath")
        If tempNodes.Count = 1 Then
            Dim TestWebPath As String
            ' The element's first child text is taken as the target path, and File.Copy overwrites
            ' any existing file there.
            TestWebPath = tempNodes(0).ChildNodes(0).Value
            If TestWebPath <> "-" Then
                System.IO.File.Copy(xmlFullFileName, TestWebPath, True)
                copiedPath = TestWebPath
            Else
                copiedPath = Nothing
            End If
        Else
            'just pass
        End If

        Return copiedPath
    End Function



    ''' <summary>
    ''' Creates the schema file when it is missing, then refreshes the header and sensor info in the
    ''' loaded document.
    ''' </summary>
    Private Sub updateXml(ByVal fileName As String)
        Dim xmlDoc As New Xml.XmlDocument


        If Not System.IO.File.Exists(fileName) Then
            saveSchemaToXML(fileName)
        End If

        xmlDoc.Load(fileName)

        Dim docNode As Xml.XmlNode
        docNode = xmlDoc.Item("document")

        updateSensorHeadersInXML(xmlDoc, docNode)
        updateSensorInfoInXML(xmlDoc)
    End Sub


    ''' <summary>
    ''' Returns fixed text that is appended to progress titles.
    ''' </summary>
    Private Function MemStatus() As String
        Return " (null)"

    End Function
    ''' <summary>
    ''' Tries up to three times with a 5 s pause after each failure. After the third failure the
    ''' dataset is cleared, not in memory, and the error reaches the caller.
    ''' </summary>
    Public Sub Read(ByVal constanttimestep As Boolean, Optional ByVal fullFileName As String = Nothing)
        Dim Trys As Integer = 3


        For i As Integer = 1 To Trys
            Try

                ' The path is resolved once, on the first attempt, and reused by the retries.
                If fullFileName Is Nothing Then
                    fullFileName = Me.FullFileName
                End If

                Dim stream As Stream
                Dim IsSingle As Boolean = False
                ' Any zip file is read as single precision; a plain file is read that way only
                ' when its path contains ".single" (case-sensitive), and otherwise as doubles.
                If LCase(fullFileName).Contains(".zip") Then
                    stream = ZipController.GetStreamFromVelraroCompressedFile(fullFileName, Me)
                    IsSingle = True
                Else
                    ' Only the underlying stream is passed on, and ReadFromStream disposes it.
                    Dim IOStream As New StreamReader(fullFileName)
                    stream = IOStream.BaseStream
                End If

                If fullFileName.Contains(".single") Then
                    IsSingle = True
                End If

                ReadFromStream(stream, IsSingle, constanttimestep)

                ' After reading a zip, FileName is reset from Description to its .single.zip or
                ' .zip form.
                If fullFileName.Contains(".zip") Then
                    If fullFileName.Contains(".single") Then
                        FileName = Description & ".single.zip"
                    Else
                        FileName = Description & ".zip"
                    End If
                End If

                mIsInMemory = True
                RaiseEvent Opened()

            Catch ex As Exception
                ' Close also raises Closed on each failed attempt, so listeners can see Closed
                ' before a later Opened.
                Close()
                If i = Trys Then Throw
                Threading.Thread.Sleep(5000)
                Continue For
            End Try
            Exit For

        Next
    End Sub

    ''' <summary>
    ''' Pads each sensor that ends before lastDate with copies of its last value, one per step.
    ''' Example: step 3600, a sensor ending at 21:00 and lastDate 23:00 give two extra values; a
    ''' sensor ending after lastDate throws.
    ''' </summary>
    Private Sub NormalizeDates(ByVal lastDate As DateTime)
        For Each station As Station In Stations
            For Each sensor As Sensor In station.Sensors
                If sensor.LastTime > lastDate Then
                    Throw New Exception(String.Format("Unexpected exception: last time in sensor '{0}', station '{1}' is greater than dataset last time.", sensor.Description, station.Name))

                ElseIf sensor.LastTime < lastDate Then
                    Dim numberOfAdditionalTimes As Integer = CInt(lastDate.Subtract(sensor.LastTime).TotalSeconds / sensor.TimeStep)
                    Dim valuesInitialCount As Integer = sensor.Values.Length

                    Dim LastValue = sensor.Values.Last

                    Array.Resize(sensor.Values, valuesInitialCount + numberOfAdditionalTimes)

                    For i As Integer = valuesInitialCount To sensor.Values.Length - 1
                        sensor.Values(i) = LastValue
                    Next
                End If

            Next

        Next


    End Sub

    ''' <summary>
    ''' Replaces all stations with those in the stream, reading the layout written by
    ''' WriteBinaryStream; readAsSingle must match the precision the file was written with.
    ''' </summary>
    Public Sub ReadFromStream(ByRef stream As Stream, ByVal readAsSingle As Boolean, ByVal ConstantTimeStep As Boolean)

        Using stream

            Dim reader As New BinaryReader(stream)
            Try
                ' Clear cuts the station list off from this dataset, so it is linked again at
                ' once, before any station is added.
                Clear()
                mStations.DataSet = Me
                mGuid = reader.ReadString
                mLastComputer = reader.ReadString
                mLastUser = reader.ReadString
                mLastDateModified = DateTime.FromBinary(reader.ReadInt64)
                Dim version As Single
                If readAsSingle Then
                    version = reader.ReadSingle
                Else
                    version = CSng(reader.ReadDouble)
                End If
                ' Files of version 1.004 or later turn the ConstantTimeStep field on. The
                ' parameter of the same name, passed to SensorFactory.Read below, keeps the
                ' caller's value.
                If version >= 1.004F Then
                    Me.ConstantTimeStep = True
                End If
                Dim numStations As Integer
                numStations = reader.ReadInt32
                For nStat As Integer = 0 To numStations - 1
                    Dim stationName As String = reader.ReadString
                    Dim code As String = reader.ReadString
                    Dim concern As String = reader.ReadString
                    Dim x, y, z As Single
                    If readAsSingle Then
                        x = reader.ReadSingle
                        y = reader.ReadSingle
                        z = reader.ReadSingle
                    Else
                        x = CSng(reader.ReadDouble)
                        y = CSng(reader.ReadDouble)
                        z = CSng(reader.ReadDouble)
                    End If
                    Dim Station As New Station(stationName, code, concern, x, y, z)
                    ' Station keys are present only in files newer than version 1.001.
                    If version > 1.001F Then
                        Station.Key = reader.ReadString
                    End If
                    mStations.Add(Station)
                    Dim NumSensors As Integer
                    NumSensors = reader.ReadInt32
                    Dim Factory As New SensorFactory

                    For nNum As Integer = 0 To NumSensors - 1

                        Station.Sensors.Add(Factory.Read(reader, version, readAsSingle, ConstantTimeStep, Timestep))

                        ' Computed sensors skip the check below. For measured sensors, a first
                        ' time with a nonzero millisecond part is appended, tab-separated, to a
                        ' text file named after the database description; any error there is
                        ' ignored so it cannot stop the load.
                        If Station.Sensors(nNum).Type = SensorTypeEnum.Computed Then
                            Continue For
                        End If
                        Try
                            Dim milli As Integer = Station.Sensors(nNum).FirstTime.Millisecond
                            If milli <> 0 Then
                                Dim senDescr As String = Station.Sensors(nNum).Description
                                Using sw As IO.StreamWriter = New IO.StreamWriter("x:\milliseconds\" & Groupe.DataBase.Description & ".txt", True)
                                    sw.WriteLine(Groupe.Name & vbTab & Description & vbTab & Station.Name & vbTab & senDescr & vbTab & CType(Station.Sensors(nNum).FirstTime.Millisecond, String))
                                End Using
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                Next

                ' After any successful load, the dataset is switched to the constant-time-step
                ' layout at version 1.004, so the next Save writes that form whatever the file
                ' held.
                Me.ConstantTimeStep = True
                readAsSingle = True
                mVersion = 1.004F

                reader.Close()
                reader = Nothing
                stream.Close()
                stream.Dispose()
            Catch ex As Exception
                reader.Close()
                reader = Nothing
                stream.Close()
                stream.Dispose()
                ' The failure is reported as a new exception with the original message, and Read
                ' then retries.
                Throw New Exception("Error during opening of dataset '" & ex.Message)
            End Try

        End Using
    End Sub


    ''' <summary>
    ''' Loads series XML in the layout WriteToXML writes: the root's first child is skipped, and
    ''' each later child is a series whose first child is its header. Each series becomes a new
    ''' measured sensor with category Debit and unit MetresCubeParSeconde, on the station named by
    ''' locationId, which is created with zero coordinates if missing.
    ''' </summary>
    Public Sub ReadFromXML()
        Dim tempfile As New FileInfo(FullFileName)
        If Not tempfile.Exists Then
            Throw New Exception("File not found " & FullFileName)
        End If
        Dim doc As New Xml.XmlDocument
        doc.Load(FullFileName)


        Clear()
        mStations.DataSet = Me

        Dim tok() As String = Me.FullFileName.Split("\"c)
        Console.Write("    loading '" & tok.Last & "' ... ")
        Dim progressColumn As Integer = Console.CursorLeft
        Dim ft As DateTime

        Try
            Dim rootNode As Xml.XmlNode = doc.DocumentElement
            Dim rootNodeChildNodes As Xml.XmlNodeList = rootNode.ChildNodes

            Dim childCount As Integer = rootNodeChildNodes.Count

            ' Starting at 1 skips the root's first child, which is the timeZone element in
            ' WriteToXML's output.
            For i As Integer = 1 To rootNodeChildNodes.Count - 1
                Console.CursorLeft = progressColumn
                Console.Write(CInt(100 * (i + 1) / childCount) & "%  ")

                Dim DasHeaderXml As Xml.XmlNode = rootNodeChildNodes(i)("header")
                Dim DasStation_id As String
                DasStation_id = DasHeaderXml("locationId").InnerText
                Dim DasStation As Station = mStations.Find(DasStation_id)
                If DasStation Is Nothing Then
                    Dim X As Single = 0
                    Dim Y As Single = 0
                    Dim Z As Single = 0
                    DasStation = New Station(DasStation_id, X, Y, Z)
                    mStations.Add(DasStation)
                End If
                Dim ColNameOrSensorName = rootNodeChildNodes.Item(i)("header")("parameterId").InnerText
                Dim OneSensor As Sensor = Nothing
                ' A sensor is added for every series, even when the station already has one with
                ' that parameterId.
                OneSensor = New MeasuredSensor(ColNameOrSensorName, SensorCategoryEnum.Debit, SensorUnitEnum.MetresCubeParSeconde)
                DasStation.Sensors.Add(OneSensor)

                Dim ListOfChildNodesFromOneChannel As Xml.XmlNodeList = rootNodeChildNodes(i).ChildNodes

                Dim DasObservations As Xml.XmlNode
                ' k starts at 1 to skip the header, and event k goes to value index k - 1.
                For k As Integer = 1 To ListOfChildNodesFromOneChannel.Count - 1
                    DasObservations = ListOfChildNodesFromOneChannel.Item(k)

                    Dim DatDasValue As String = ListOfChildNodesFromOneChannel.Item(k).Attributes.GetNamedItem("date").Value & " " & ListOfChildNodesFromOneChannel.Item(k).Attributes.GetNamedItem("time").Value
                    Dim DatDas As DateTime
                    ' A time of 24:00:00 is read as 00:00:00 of the next day: the text is changed
                    ' first, then one day is added.
                    If DatDasValue.Contains("24:00:00") Then
                        DatDasValue = DatDasValue.Replace("24:00:00", "00:00:00")
                        DatDas = DateTime.ParseExact(DatDasValue, "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat)
                        DatDas = DatDas.AddDays(1)
                    Else
                        DatDas = DateTime.ParseExact(DatDasValue, "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat)
                    End If

                    ' The first event sizes the sensor for all events and sets FirstTime, and the
                    ' second sets TimeStep from its gap to the first. Later event times are not
                    ' checked, because values are placed by position.
                    If k = 1 Then
                        OneSensor.init(ListOfChildNodesFromOneChannel.Count - 1)
                        OneSensor.FirstTime = DatDas
                        ft = DatDas
                    ElseIf k = 2 Then
                        Dim stepSeconds As Integer = CInt(DatDas.Subtract(ft).TotalSeconds)
                        OneSensor.TimeStep = stepSeconds
                    End If


                    Dim DasValue As Single
                    DasValue = CSng(ListOfChildNodesFromOneChannel.Item(k).Attributes.GetNamedItem("value").Value)

                    OneSensor.Values(k - 1) = DasValue
                Next
            Next

            Console.CursorLeft = progressColumn
            Console.WriteLine("Done")

            mIsInMemory = True
            RaiseEvent Opened()

        Catch ex As Exception
            Throw New Exception("Error during parsing of xml '" & tok.Last() & "' " & ex.Message)
        Finally
            tempfile = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes each sensor, or every sensor of every station when senList is Nothing, as a series.
    ''' Each series has a header (type mean, station name, description, time step element, start and
    ''' end dates, missing value -999) followed by one event per value. Nothing entries are skipped,
    ''' and a sensor without values gets a header only.
    ''' </summary>
    Public Sub WriteToXML(xmlFullFilename As String, Optional senList As List(Of Sensor) = Nothing)
        Try
            If senList Is Nothing Then
                senList = New List(Of Sensor)
                For Each station As Station In Me.Stations
                    For Each sensor As Sensor In station.Sensors
                        senList.Add(sensor)
                    Next
                Next
            End If

            Dim xmldoc As XmlDocument
            xmldoc = New XmlDocument()

            'create , xmldec and add it to XmlDoc
            Dim xmldec As XmlDeclaration
            xmldec = xmldoc.CreateXmlDeclaration("1.0", "UTF-8", String.Empty)
            xmldoc.AppendChild(xmldec)

            'create the root element
            Dim RootNode As XmlNode
            RootNode = xmldoc.CreateElement("TimeSeries")
            xmldoc.AppendChild(RootNode)
            Dim timeZoneNode As XmlNode
            timeZoneNode = xmldoc.CreateElement("timeZone")
            Dim timeZoneValue As XmlNode
            timeZoneValue = xmldoc.CreateTextNode("super1")
            timeZoneValue.Value = "0"
            timeZoneNode.AppendChild(timeZoneValue)
            RootNode.AppendChild(timeZoneNode)

            Dim currentSenNumber As Integer = 0
            Dim senCount As Integer = senList.Count
            For Each sensor As Sensor In senList
                If sensor Is Nothing Then
                    Continue For
                End If
                Dim seriesNode As XmlNode
                seriesNode = xmldoc.CreateElement("series")
                RootNode.AppendChild(seriesNode)

                Dim headerNode As XmlNode
                headerNode = xmldoc.CreateElement("header")
                seriesNode.AppendChild(headerNode)

                Dim typeNode As XmlNode
                typeNode = xmldoc.CreateElement("type")
                Dim typeValue As XmlNode
                typeValue = xmldoc.CreateTextNode("mean")
                typeNode.AppendChild(typeValue)
                headerNode.AppendChild(typeNode)

                Dim locationIdNode As XmlNode
                locationIdNode = xmldoc.CreateElement("locationId")
                Dim locationIdValue As XmlNode
                locationIdValue = xmldoc.CreateTextNode("super4")
                locationIdValue.Value = sensor.Station.Name
                locationIdNode.AppendChild(locationIdValue)
                headerNode.AppendChild(locationIdNode)

                Dim parameterIdNode As XmlNode
                parameterIdNode = xmldoc.CreateElement("parameterId")
                Dim parameterIdValue As XmlNode
                parameterIdValue = xmldoc.CreateTextNode("super3")
                parameterIdValue.Value = sensor.Description
                parameterIdNode.AppendChild(parameterIdValue)
                headerNode.AppendChild(parameterIdNode)

                Dim stepNode As XmlNode
                stepNode = xmldoc.CreateElement("timeStep")
                Dim stepNodeUnit As XmlAttribute
                stepNodeUnit = xmldoc.CreateAttribute("unit")
                stepNodeUnit.Value = "second"
                stepNode.Attributes.Append(stepNodeUnit)
                Dim stepNodeMulti As XmlAttribute
                stepNodeMulti = xmldoc.CreateAttribute("multiplier")
                stepNodeMulti.Value = "3600"
                stepNode.Attributes.Append(stepNodeMulti)
                headerNode.AppendChild(stepNode)

                Dim startDateNode As XmlNode
                startDateNode = xmldoc.CreateElement("startDate")
                Dim startDateNodeDate As XmlAttribute
                startDateNodeDate = xmldoc.CreateAttribute("date")
                startDateNodeDate.Value = sensor.FirstTime.ToString("yyyy-MM-dd")
                startDateNode.Attributes.Append(startDateNodeDate)
                Dim startDateNodeTime As XmlAttribute
                startDateNodeTime = xmldoc.CreateAttribute("time")
                startDateNodeTime.Value = sensor.FirstTime.ToString("HH:mm:ss")
                startDateNode.Attributes.Append(startDateNodeTime)
                headerNode.AppendChild(startDateNode)

                Dim endDateNode As XmlNode
                endDateNode = xmldoc.CreateElement("endDate")
                Dim endDateNodeDate As XmlAttribute
                endDateNodeDate = xmldoc.CreateAttribute("date")
                endDateNodeDate.Value = sensor.LastTime.ToString("yyyy-MM-dd")
                endDateNode.Attributes.Append(endDateNodeDate)
                Dim endDateNodeTime As XmlAttribute
                endDateNodeTime = xmldoc.CreateAttribute("time")
                endDateNodeTime.Value = sensor.LastTime.ToString("HH:mm:ss")
                endDateNode.Attributes.Append(endDateNodeTime)
                headerNode.AppendChild(endDateNode)

                Dim missValNode As XmlNode
                missValNode = xmldoc.CreateElement("missVal")
                Dim missValValue As XmlNode
                missValValue = xmldoc.CreateTextNode("super4")
                missValValue.Value = "-999"
                missValNode.AppendChild(missValValue)
                headerNode.AppendChild(missValNode)

                If sensor.Values Is Nothing Then
                    Continue For
                End If
                For dIndex As Integer = 0 To sensor.Values.Count - 1

                    Dim eventNode As XmlNode
                    eventNode = xmldoc.CreateElement("event")

                    Dim eventNodeDate As XmlAttribute
                    eventNodeDate = xmldoc.CreateAttribute("date")
                    eventNodeDate.Value = sensor(dIndex).ToString("yyyy-MM-dd")
                    eventNode.Attributes.Append(eventNodeDate)
                    Dim eventNodeFlag As XmlAttribute
                    eventNodeFlag = xmldoc.CreateAttribute("flag")
                    eventNodeFlag.Value = "0"
                    eventNode.Attributes.Append(eventNodeFlag)
                    Dim eventNodeTime As XmlAttribute
                    eventNodeTime = xmldoc.CreateAttribute("time")
                    eventNodeTime.Value = sensor(dIndex).ToString("HH:mm:ss")
                    eventNode.Attributes.Append(eventNodeTime)
                    Dim eventNodeValue As XmlAttribute
                    eventNodeValue = xmldoc.CreateAttribute("value")
                    ' Values are written with the current culture, and ReadFromXML parses them
                    ' back with CSng under the same culture.
                    eventNodeValue.Value = sensor.Values(dIndex).ToString
                    eventNode.Attributes.Append(eventNodeValue)

                    seriesNode.AppendChild(eventNode)
                Next
            Next
            xmldoc.Save(xmlFullFilename)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Imports the "station" elements of the first "run" element, adding values to the Debit,
    ''' Precipitation, Hauteur and Humidity sensors of the matching station.
    ''' </summary>
    Public Sub ReadFromXML(ByVal fileToImport As String)
        Try
            Dim doc As New Xml.XmlDocument
            Dim hl As XmlNodeList

            doc.Load(fileToImport)
            hl = doc.SelectNodes("run")
            Dim ResultatsNoeuds As XmlNodeList = hl(0).SelectNodes("station")


            For Each noeud As XmlNode In ResultatsNoeuds

                Try
                    Dim Station As String = ""

                    ' The station name is the second "-"-separated part of the "no" attribute, so
                    ' "A-123" gives "123".
                    Station = Split(noeud.Attributes.GetNamedItem("no").Value, "-")(1)
                    Dim sta As Station = Me.Stations.Find(Station)

                    Dim ImportAllSensors As Boolean = True
                    If ImportAllSensors = False Then
                        If sta Is Nothing Then
                            Continue For
                        End If

                        Dim senDebit As Sensor = sta.Sensors.Find("Debit")
                        If senDebit Is Nothing Then
                            Continue For
                        End If
                        Dim SousElementsNode As Xml.XmlNodeList = noeud.ChildNodes
                        Dim WertNode As XmlNodeList = SousElementsNode(0).SelectNodes("wert")

                        For Each Node As XmlNode In WertNode
                            Dim dzt As DateTime
                            DateTime.TryParseExact(Node.Attributes.GetNamedItem("dat").Value, "dd.MM.yyyy HH:mm", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat, Globalization.DateTimeStyles.AssumeLocal, dzt)
                            If dzt = Nothing Then
                                Continue For
                            End If

                            Dim valeur1 As Single = CSng(Node.Attributes.GetNamedItem("q").Value)


                            Dim now1 As Date
                            now1 = Now
                            now1 = now1.AddHours(-1)
                            now1 = now1.AddMinutes(-(Now.Minute))
                            Dim nowTime As DateTime
                            nowTime = now1.AddSeconds(-(Now.Second))

                            If dzt.Subtract(nowTime).TotalSeconds > 0 Then
                                If Not Me.Description.Contains("Simulation") Then
                                    senDebit.AddOrReplace(dzt, valeur1)
                                End If
                            Else
                                If Me.Description.Contains("Simulation") Then
                                    senDebit.AddOrReplace(dzt, valeur1)
                                End If
                            End If
                        Next
                    Else

                        Dim sen_Debit As Sensor = Nothing
                        Dim sen_Precip As Sensor = Nothing
                        Dim sen_Hauteur As Sensor = Nothing
                        Dim sen_Humidity As Sensor = Nothing

                        ' A missing station is created with the four sensors Debit, Precipitation,
                        ' Hauteur and Humidity. An existing station must already have all four;
                        ' otherwise that station's import fails and is skipped by the empty Catch.
                        If sta Is Nothing Then
                            sta = New Station(Station, 0, 0, 0)
                            Me.Stations.Add(sta)

                            Dim Sensor As Sensor


                            Sensor = New MeasuredSensor("Debit", SensorCategoryEnum.Debit, SensorUnitEnum.MetresCubeParSeconde)
                            sta.Sensors.Add(Sensor)

                            Sensor = New MeasuredSensor("Precipitation", SensorCategoryEnum.Precipitation, SensorUnitEnum.MillimetresHeure)
                            sta.Sensors.Add(Sensor)

                            Sensor = New MeasuredSensor("Hauteur", SensorCategoryEnum.HauteurNeige, SensorUnitEnum.Metres)
                            sta.Sensors.Add(Sensor)

                            Sensor = New MeasuredSensor("Humidity", SensorCategoryEnum.None, SensorUnitEnum.None)
                            sta.Sensors.Add(Sensor)

                        End If

                        sen_Debit = sta.Sensors.Find("Debit")
                        sen_Precip = sta.Sensors.Find("Precipitation")
                        sen_Hauteur = sta.Sensors.Find("Hauteur")
                        sen_Humidity = sta.Sensors.Find("Humidity")

                        Dim SousElementsNode As Xml.XmlNodeList = noeud.ChildNodes
                        ' Only the first child of the station element is searched for "wert"
                        ' entries.
                        Dim WertNode As XmlNodeList = SousElementsNode(0).SelectNodes("wert")

                        For Each Node As XmlNode In WertNode
                            Dim dzt As DateTime
                            ' Dates use the format "dd.MM.yyyy HH:mm"; a failed parse leaves the
                            ' default value, and the entry is skipped.
                            DateTime.TryParseExact(Node.Attributes.GetNamedItem("dat").Value, "dd.MM.yyyy HH:mm", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat, Globalization.DateTimeStyles.AssumeLocal, dzt)
                            If dzt = Nothing Then
                                Continue For
                            End If

                            Dim valeur2 As Single = CSng(Node.Attributes.GetNamedItem("q").Value)
                            ' q goes to Debit, p to Precipitation, s divided by 1000 to Hauteur
                            ' (1250 becomes 1.25) and h to Humidity; AddOrReplace overwrites any
                            ' value at the same time.
                            sen_Debit.AddOrReplace(dzt, valeur2)
                            valeur2 = CSng(Node.Attributes.GetNamedItem("p").Value)
                            sen_Precip.AddOrReplace(dzt, valeur2)
                            valeur2 = CSng(Node.Attributes.GetNamedItem("s").Value)
                            sen_Hauteur.AddOrReplace(dzt, valeur2 / 1000)
                            valeur2 = CSng(Node.Attributes.GetNamedItem("h").Value)
                            sen_Humidity.AddOrReplace(dzt, valeur2)
                        Next
                    End If

                Catch ex As Exception

                End Try
            Next

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Loads only the stations whose name part before the first "|" equals OCheckedName, for
    ''' example "Gare|22" for "Gare"; the others are read and discarded so the reader stays aligned.
    ''' A missing file leaves the dataset unchanged.
    ''' </summary>
    Public Sub Search(ByVal OCheckedName As String, ByVal constanttimestep As Boolean)
        Try
            Dim tempfile As New FileInfo(FullFileName)
            Dim IsSingle As Boolean = False

            ' Zip or .single files are read as single precision and others as doubles, as in Read.
            If LCase(tempfile.FullName).Contains(".zip") Or tempfile.FullName.Contains(".single") Then
                IsSingle = True
            End If

            If tempfile.Exists Then
                Using IOStream As Stream = If(LCase(FullFileName).Contains(".zip"), ZipController.GetStreamFromVelraroCompressedFile(FullFileName, Me), New FileStream(FullFileName, FileMode.Open, FileAccess.Read))

                    Dim Reader As New BinaryReader(IOStream)

                    Clear()
                    mStations.DataSet = Me
                    mGuid = Reader.ReadString
                    mLastComputer = Reader.ReadString
                    mLastUser = Reader.ReadString
                    mLastDateModified = DateTime.FromBinary(Reader.ReadInt64)
                    Dim version As Single
                    If IsSingle Then
                        version = Reader.ReadSingle
                    Else
                        version = CSng(Reader.ReadDouble)
                    End If

                    Dim numStation As Integer = Reader.ReadInt32
                    For nstat As Integer = 0 To numStation - 1
                        Dim stationName As String = Reader.ReadString
                        Dim sName As String = stationName.Split("|"c)(0)
                        If sName = OCheckedName Then
                            Dim code As String = Reader.ReadString
                            Dim concern As String = Reader.ReadString
                            Dim x, y, z As Single
                            If IsSingle Then
                                x = Reader.ReadSingle
                                y = Reader.ReadSingle
                                z = Reader.ReadSingle
                            Else
                                x = CSng(Reader.ReadDouble)
                                y = CSng(Reader.ReadDouble)
                                z = CSng(Reader.ReadDouble)
                            End If
                            Dim Station As New Station(stationName, code, concern, x, y, z)
                            If version > 1.001F Then
                                Station.Key = Reader.ReadString
                            End If
                            mStations.Add(Station)

                            Dim NumSensors As Integer
                            NumSensors = Reader.ReadInt32
                            Dim Factory As New SensorFactory

                            For nNum As Integer = 0 To NumSensors - 1
                                ' Sensors here get a time step argument of 0, unlike
                                ' ReadFromStream, which passes Timestep.
                                Station.Sensors.Add(Factory.Read(Reader, version, IsSingle, constanttimestep, 0))
                            Next
                        Else

                            Dim code As String = Reader.ReadString
                            Dim concern As String = Reader.ReadString
                            Dim x, y, z As Single
                            If IsSingle Then
                                x = Reader.ReadSingle
                                y = Reader.ReadSingle
                                z = Reader.ReadSingle
                            Else
                                x = CSng(Reader.ReadDouble)
                                y = CSng(Reader.ReadDouble)
                                z = CSng(Reader.ReadDouble)
                            End If
                            Dim Station As New Station(stationName, code, concern, x, y, z)
                            If version > 1.001F Then
                                Station.Key = Reader.ReadString
                            End If
                            Dim NumSensors As Integer
                            NumSensors = Reader.ReadInt32
                            Dim Factory As New SensorFactory

                            For nNum As Integer = 0 To NumSensors - 1
                                ' Read and discarded only to move past the sensor's bytes.
                                Factory.Read(Reader, version, IsSingle, constanttimestep, 0)
                            Next

                        End If
                    Next

                    mIsInMemory = True
                    RaiseEvent Opened()
                    Reader.Close()

                End Using
            End If


        Catch ex As Exception
            Throw New Exception(ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Latest LastTime over all sensors, or DateTime.MinValue when there are none; a sensor whose
    ''' LastTime throws is ignored.
    ''' </summary>
    Public Function LastDateInDataset() As DateTime
        Dim DateMax As DateTime = DateTime.MinValue
        For Each station As Station In Stations
            For Each sensor As Sensor In station.Sensors
                Try
                    If sensor.LastTime.Subtract(DateMax).TotalSeconds > 0 Then
                        DateMax = sensor.LastTime
                    End If
                Catch ex As Exception

                End Try
            Next
        Next
        Return DateMax

    End Function


    ''' <summary>
    ''' Earliest first time over sensors that have values, ignoring first times in year 1000 or
    ''' earlier.
    ''' </summary>
    Public Function FirstDateInDataset() As DateTime
        Dim DateMin As New DateTime
        ' The start value is year 3001 (year 1 plus 3000), later than any real date. If it
        ' survives the loop, Nothing, that is DateTime.MinValue, is returned.
        DateMin = DateMin.AddYears(3000)
        For Each station As Station In Stations
            For Each sensor As Sensor In station.Sensors
                Try
                    If sensor.Values Is Nothing Then
                        Continue For
                    Else
                        If sensor.FirstTime < DateMin Then
                            If sensor.FirstTime.Year > 1000 Then
                                DateMin = sensor.FirstTime
                            End If
                        End If
                    End If

                Catch ex As Exception

                End Try
            Next
        Next
        If DateMin.Year = 3001 Then
            DateMin = Nothing
        End If
        FirstDateInDataset = DateMin

    End Function

    ''' <summary>
    ''' Delegates to each station; it uses Stations, so the dataset is loaded first if it is on
    ''' disk.
    ''' </summary>
    Public Sub Clean(ByVal DateStart As DateTime, ByVal DateEnd As DateTime)
        For Each station As Station In Stations
            station.Clean(DateStart, DateEnd)
        Next

    End Sub

    ''' <summary>
    ''' Colons are not allowed in Windows file names, so "Run 12:00" becomes "Run 12.00"; every file
    ''' name derived from Description goes through this.
    ''' </summary>
    Public Function ReplaceDatasetCharacters(ByVal inputString As String) As String
        Return inputString.Replace(":", ".")
    End Function

End Class
