' Keeps a catalogue of groups and their datasets in memory and moves it between a binary VELRARO
' file, an XML file and a SQL table. Read picks the reader from the file extension: a binary file
' is read, written out as a new time-stamped XML file, and the instance then points at that XML
' file. Save writes only XML. The binary writers start with a header that holds a fresh GUID, and
' the timer polls that header to notice another instance's write and reload. lastSaveInFile is set
' after each write, and saveXml compares it with the file's last write time so it does not
' overwrite an XML file that was changed elsewhere.
Imports System.IO
Imports System.Xml
Imports System.Threading
Imports SqlEngine

Public Class DataBase
    Private mDescription As String = "New Database"
    ''' <summary>
    ''' Set when the object is built. readVELRARO replaces it from the file, while readXML and
    ''' readFromSQL keep the construction time.
    ''' </summary>
    Private mDateCreated As DateTime = Now
    Private mFileName As String
    ''' <summary>
    ''' Written as webXmlPath by saveXml and replaced by readXML from that element, so a catalogue
    ''' saved before any XML read carries "-".
    ''' </summary>
    Private mRemoteXmlFileName As String = "-"
    ''' <summary>
    ''' Written to the binary header and to the XML. readVELRARO reads the file's version into a
    ''' local and leaves this field alone; readXML overwrites it. saveXml adds dataSetMaxTimeSpan
    ''' only while this equals 1.002.
    ''' </summary>
    Private mVersion As Single = 1.002 ' Version initiale de VELRARO
    ''' <summary>
    ''' The collection gets a back-reference to this instance in the constructor and again in
    ''' readFromSQL, which replaces it. Close clears that reference.
    ''' </summary>
    Private mGroups As New Groupes
    Public Event ErrorOnSave(ByVal Message As String)
    Public Event ConcurrencyViolation(ByVal UserName As String, ByVal ComputerName As String, ByVal LastModified As DateTime)
    ''' <summary>
    ''' Raised by the timer only after it has reloaded the catalogue because the header GUID
    ''' changed.
    ''' </summary>
    Public Event ChangesOnServer(ByVal UserName As String, ByVal ComputerName As String, ByVal LastModified As DateTime)
    ''' <summary>
    ''' Replaced with a new GUID on every binary write and read back by readVELRARO. The timer
    ''' compares it with the GUID on disk, so this instance's own saves never look like foreign
    ''' changes.
    ''' </summary>
    Private mGuid As String
    Private mLastUser As String
    Private mLastComputer As String
    Private mLastDateModified As DateTime
    ''' <summary>
    ''' Declared WithEvents so that mTimer_Tick handles its Tick. Interval is in milliseconds,
    ''' derived from mUpdateDelay.
    ''' </summary>
    Private WithEvents mTimer As Windows.Forms.Timer
    ''' <summary>
    ''' Seconds between server checks. The default 300 gives an Interval of 300000 ms, which is five
    ''' minutes.
    ''' </summary>
    Private mUpdateDelay As Single = 300
    ''' <summary>
    ''' Log of write errors and detected server edits, filled by CreateFileVELRARO and the timer.
    ''' </summary>
    Private mEvents As New EventEntries
    ''' <summary>
    ''' Last write time stamped on the file by the latest write, or read from the file by Read and
    ''' readFromSQL. saveXml compares it with the file on disk before overwriting.
    ''' </summary>
    Public lastSaveInFile As System.DateTime

#Region "Constructeur"
    ''' <summary>
    ''' The timer is created disabled and is enabled only when CreateFileVELRARO writes to the
    ''' current mFileName.
    ''' </summary>
    Public Sub New()
        mGroups.DataBase = Me
        mTimer = New Windows.Forms.Timer
        ' The Single product is converted to the Integer milliseconds that the timer expects. For
        ' example, 300 s becomes 300000 ms.
        mTimer.Interval = mUpdateDelay * 1000
        mTimer.Enabled = False
    End Sub

    ''' <summary>
    ''' Copies only the description and a clone of each group. The file name, GUID, version, remote
    ''' path and timer state come from the new instance's defaults, and DateCreated becomes the time
    ''' of cloning.
    ''' </summary>
    Public Function Clone() As DataBase
        Dim db As New DataBase
        ' The field, not the property, whose setter would save a database that has no file.
        db.mDescription = mDescription
        For Each grp As Groupe In mGroups
            db.Groups.Add(grp.Clone, True)
        Next
        Return db
    End Function
#End Region

#Region "Accessors"
    Public ReadOnly Property Version() As Single
        Get
            Return mVersion
        End Get
    End Property

    Public ReadOnly Property Events() As EventEntries
        Get
            Return mEvents
        End Get
    End Property

    ''' <summary>
    ''' Value in seconds. Setting it to 60 makes the Interval 60000 ms.
    ''' </summary>
    Public Property UpdateDelay() As Single
        Get
            Return mUpdateDelay
        End Get
        Set(ByVal value As Single)
            ' Interval is touched only on a real change, and whether the timer is running is left
            ' as it was.
            If value <> mUpdateDelay Then
                mUpdateDelay = value
                mTimer.Interval = mUpdateDelay * 1000
                ' On ne change pas mTimer.Enabled
            End If
        End Set
    End Property

    Public ReadOnly Property LastEdition() As String
        Get
            ' Filled only from a binary header (writes, readVELRARO or the timer); readXML does not
            ' set these fields.
            Return mLastDateModified.ToString & " by " & mLastUser & " on " & mLastComputer
        End Get
    End Property

    ''' <summary>
    ''' The timer reads mFileName afresh at each tick, so a new name is watched from the next tick
    ''' on.
    ''' </summary>
    Public Property FileName() As String
        Get
            Return mFileName
        End Get
        Set(ByVal value As String)
            mFileName = value
            ' Pas de save...
        End Set
    End Property

    ''' <summary>
    ''' Directory part of the catalogue path; the datasets' binary files are looked up relative to
    ''' this folder elsewhere.
    ''' </summary>
    Public ReadOnly Property Path() As String
        Get
            Return System.IO.Path.GetDirectoryName(mFileName)
        End Get
    End Property

    Friend ReadOnly Property GetRandomDatasetFileName() As String
        Get
            ' Each call builds a new name, "z" followed by a new GUID and ".xbin". No file is
            ' created here.
            Return "z" + Guid.NewGuid().ToString + ".xbin"
        End Get
    End Property

    ''' <summary>
    ''' Changing the value saves at once through Save, so FileName must already end in .velraro or
    ''' .xml, or an error window appears instead.
    ''' </summary>
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            ' Assigning the same text does not trigger a save.
            If value <> mDescription Then
                mDescription = value
                Me.Save()
            End If
        End Set
    End Property

    Public ReadOnly Property DateCreated() As DateTime
        Get
            Return mDateCreated
        End Get
    End Property

    Public ReadOnly Property Groups() As Groupes
        Get
            Return mGroups
        End Get
    End Property

    ''' <summary>
    ''' Size in bytes of the catalogue file itself, or 0 when no file exists at that path.
    ''' </summary>
    Public ReadOnly Property MetaDataSize() As Long
        Get
            Dim fi As New IO.FileInfo(mFileName)
            If fi.Exists Then Return fi.Length
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Catalogue size plus each dataset's DataSize. Any exception in the loop returns 0 rather than
    ''' a partial sum.
    ''' </summary>
    Public ReadOnly Property DatabaseSize() As Long
        Get
            Try
                Dim size As Long = MetaDataSize
                For Each grp As Groupe In mGroups
                    For Each ds As DataSet In grp.DataSets
                        size += ds.DataSize
                    Next
                Next
                Return size
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property
#End Region

#Region "Find..."
    ''' <summary>
    ''' Linear scan that returns the first group whose FullPath matches exactly, or Nothing.
    ''' </summary>
    Public Function FindGroup(ByVal FullPath As String) As Groupe
        For Each grp As Groupe In mGroups
            If grp.FullPath = FullPath Then Return grp
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Expects "group;dataset", for example "G1;DS1". The first part goes to Groups.Find and the
    ''' second to the group's DataSets.Find; any further parts are ignored.
    ''' </summary>
    Public Function FindDataSet(ByVal FullPath As String) As DataSet
        Dim encoded() As String = Split(FullPath, ";")
        Dim grp As Groupe = Groups.Find(encoded(0))
        If grp Is Nothing Then Return Nothing
        Dim ds As DataSet = grp.DataSets.Find(encoded(1))
        If ds Is Nothing Then Return Nothing
        Return ds
    End Function

    ''' <summary>
    ''' Paths that resolve to no group or no dataset are skipped silently. The result keeps the
    ''' input order and can be shorter than the input.
    ''' </summary>
    Public Function FindDataSets(ByVal FullPaths As List(Of String)) As List(Of DataSet)
        Dim datasets As New List(Of DataSet)
        For Each FullPath In FullPaths
            Dim Encoded() As String = Split(FullPath, ";")
            Dim grp As Groupe = Groups.Find(Encoded(0))
            If grp Is Nothing Then

            Else
                Dim ds As DataSet = grp.DataSets.Find(Encoded(1))
                If ds Is Nothing Then

                Else
                    datasets.Add(ds)
                End If
            End If
        Next
        Return datasets
    End Function

    ''' <summary>
    ''' Uses "|" between its three parts, then rejoins the first two with ";" for FindDataSet. For
    ''' example, "G|D|S" looks up "G;D" and then the station whose Key is "S". Any other part count
    ''' returns Nothing.
    ''' </summary>
    Public Function FindStation(ByVal FullPath As String) As Station
        Dim separator As String = "|"
        Dim encoded() As String = FullPath.Split(separator.ToCharArray)
        If encoded.GetLength(0) = 3 Then
            Dim DataSetFullPath As String = encoded(0) + ";" + encoded(1)
            Dim ds As DataSet = FindDataSet(DataSetFullPath)
            If Not ds Is Nothing Then
                For Each stat As Station In ds.Stations
                    If stat.Key = encoded(2) Then
                        Return stat
                    End If
                Next
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Expects four ";"-separated parts (group, dataset, station, sensor) and stops with Nothing at
    ''' the first level that does not resolve.
    ''' </summary>
    Public Function FindSensor(ByVal FullPath As String) As Sensor
        Dim separator As String = ";"
        Dim encoded() As String = Split(FullPath, separator)
        Dim grp As Groupe = Groups.Find(encoded(0))
        If grp Is Nothing Then Return Nothing
        Dim ds As DataSet = grp.DataSets.Find(encoded(1))
        If ds Is Nothing Then Return Nothing
        Dim stat As Station = ds.Stations.Find(encoded(2))
        If stat Is Nothing Then Return Nothing
        Dim sensor As Sensor = stat.Sensors.Find(encoded(3))
        Return sensor
    End Function
#End Region

#Region "Create"
    ''' <summary>
    ''' Writes the full catalogue in the binary layout that readVELRARO reads back. It also
    ''' refreshes the header fields kept in memory.
    ''' </summary>
    Public Sub CreateFileVELRARO(ByVal velraroFileName As String)

        Try

            ' FileShare.Read lets the timer in other instances read the header while this write is
            ' in progress.
            Using fs As New FileStream(velraroFileName, FileMode.OpenOrCreate, FileAccess.Write, FileShare.Read)
                Using bw As New BinaryWriter(fs)

                    ' Set header 
                    mGuid = Guid.NewGuid.ToString
                    ' Header layout read back by readVELRARO and by the timer: GUID, computer, user,
                    ' modified time as Int64 from ToBinary, version as Single. Every write uses a
                    ' new GUID, which is what the timer compares to spot another writer.
                    bw.Write(mGuid)
                    mLastComputer = My.Computer.Name
                    bw.Write(mLastComputer)
                    mLastUser = My.User.Name
                    bw.Write(mLastUser)
                    mLastDateModified = Now
                    bw.Write(mLastDateModified.ToBinary)
                    bw.Write(mVersion)

                    bw.Write(mDescription)
                    bw.Write(mDateCreated.ToBinary)
                    ' The group count comes before the groups so that the reader knows how many
                    ' group records follow.
                    bw.Write(mGroups.Count)

                    For Each grp As Groupe In mGroups
                        bw.Write(grp.Name)
                        bw.Write(grp.Owner)
                        ' readVELRARO reads the category back with ReadInt32.
                        bw.Write(grp.Category)
                        ' The key is always written, but readVELRARO reads it only for file
                        ' versions above 1.001.
                        bw.Write(grp.Key)

                        Dim datasets As DataSets = grp.DataSets
                        ' Per-group dataset count, read back as the bound of readVELRARO's inner
                        ' loop.
                        bw.Write(datasets.Count)

                        For Each ds As DataSet In datasets
                            bw.Write(ds.Description)
                            bw.Write(ds.DateCapture.ToBinary)
                            bw.Write(ds.DateRecept.ToBinary)
                            bw.Write(ds.DateCreated.ToBinary)
                            ' The literal "FirstDate" and "LastDate" markers let readVELRARO tell
                            ' this layout from the older one, where FileName followed the three
                            ' dates directly.
                            bw.Write("FirstDate")
                            bw.Write(ds.FirstDate.ToBinary)
                            bw.Write("LastDate")
                            bw.Write(ds.LastDate.ToBinary)
                            bw.Write(ds.FileName)
                            ' The dataset key follows the file name, matching where readVELRARO
                            ' reads it when the version is above 1.001.
                            bw.Write(ds.Key)
                        Next
                    Next
                    bw.Flush()
                    bw.Close()
                End Using
                fs.Close()
                fs.Dispose()
            End Using

            ' The file is stamped with a time taken after closing, and the same value is stored,
            ' so a later GetLastWriteTime comparison starts from a zero difference.
            Dim saveTime As DateTime = Date.Now
            File.SetLastWriteTime(velraroFileName, saveTime)
            lastSaveInFile = saveTime
            ' The header just written is what the timer watches for another instance's save.
            If velraroFileName = mFileName Then mTimer.Enabled = True

        Catch ex As Exception
            ' Failures here are logged to Events and reported through ErrorOnSave instead of a
            ' window, unlike saveVELRARO.
            Debug.Print("Erreur dans CreateFile à " & Now.ToString)
            ' The entry records the time, an error label and the target file name.
            mEvents.Add(New EventEntry(Now, "Erreur d'écriture", velraroFileName))
            RaiseEvent ErrorOnSave(ex.Message)
        End Try
    End Sub
#End Region

#Region "Save"

    ''' <summary>
    ''' Only .velraro and .xml names are saved; any other extension shows an error window and writes
    ''' nothing.
    ''' </summary>
    Public Sub Save()
        ' UCase makes the extension test case-insensitive. For example, "Data.Velraro" is saved as
        ' "Data.xml"; the binary file is not touched and mFileName still names it.
        If UCase(mFileName).EndsWith(".VELRARO") Then
            ' Si un fichier VELRARO (format historique) est lu on le change en fichier XML à sauver
            Dim newXmlFileName As String = IO.Path.ChangeExtension(mFileName, ".xml")
            saveXml(newXmlFileName)
        ElseIf UCase(mFileName).EndsWith(".XML") Then
            saveXml(mFileName)
        Else
            ' Any other extension writes nothing and only shows a window, so callers such as the
            ' Description setter get no exception.
            Dim frm As New CommonTools.frmShowText("Error")
            frm.RichTextBox1.Text = Now.ToString & ": VELRARO could not save file " & mFileName & " : invalid extension."
            frm.Show()
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the binary catalogue in place, using the same layout as CreateFileVELRARO.
    ''' </summary>
    Public Sub saveVELRARO(ByVal velraroFileName As String, ByVal doTestGuid As Boolean)
        Try
            ' ReadWrite access is needed because the existing header is read before it is
            ' overwritten.
            Using fs As New IO.FileStream(velraroFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read)
                Dim bw As New BinaryWriter(fs)
                Dim br As New BinaryReader(fs)

                ' Lire le header pour trouver le guid actuel 
                Dim currentGuid As String = br.ReadString

                ' Rewinds to the start so that the new header and body overwrite the old ones from
                ' the first byte.
                fs.Seek(0, SeekOrigin.Begin)

                ' Set header
                mGuid = Guid.NewGuid.ToString
                ' Same header as CreateFileVELRARO, with a new GUID so other instances see the
                ' change.
                bw.Write(mGuid)
                mLastComputer = My.Computer.Name
                bw.Write(mLastComputer)
                mLastUser = My.User.Name
                bw.Write(mLastUser)
                mLastDateModified = Now
                bw.Write(mLastDateModified.ToBinary)
                bw.Write(mVersion)

                bw.Write(mDescription)
                bw.Write(mDateCreated.ToBinary)
                ' The body from here on is identical to CreateFileVELRARO's, so readVELRARO reads
                ' both the same way.
                bw.Write(mGroups.Count)

                For Each grp As Groupe In mGroups
                    bw.Write(grp.Name)
                    bw.Write(grp.Owner)
                    bw.Write(grp.Category)
                    bw.Write(grp.Key)

                    Dim datasets As DataSets = grp.DataSets
                    bw.Write(datasets.Count)

                    For Each ds As DataSet In datasets
                        bw.Write(ds.Description)
                        bw.Write(ds.DateCapture.ToBinary)
                        bw.Write(ds.DateRecept.ToBinary)
                        bw.Write(ds.DateCreated.ToBinary)
                        bw.Write("FirstDate")
                        bw.Write(ds.FirstDate.ToBinary)
                        bw.Write("LastDate")
                        bw.Write(ds.LastDate.ToBinary)
                        bw.Write(ds.FileName)
                        bw.Write(ds.Key)
                    Next
                Next
                bw.Flush()

                ' Closing the reader also closes the shared stream, which is why the writer was
                ' flushed first.
                br.Close()

                bw.Close()
                Debug.Print("Ecriture de la BD à " & Now.ToString)

                fs.Close()
                fs.Dispose()
            End Using

            ' Stamped after closing, as in CreateFileVELRARO, so lastSaveInFile matches the file's
            ' own time.
            Dim saveTime As DateTime = Date.Now
            File.SetLastWriteTime(velraroFileName, saveTime)
            lastSaveInFile = saveTime


        Catch ex As Exception

            ' Errors are shown in a window rather than logged to Events or raised through
            ' ErrorOnSave, and the caller is not told.
            Dim frm As New CommonTools.frmShowText("Error")
            frm.RichTextBox1.Text = Now.ToString & ": Critical error saving " & velraroFileName & " (VELRARO File): " & ex.ToString
            frm.Show()
        End Try
    End Sub

    ''' <summary>
    ''' When the file exists, waits until it can be opened and refuses to write if it changed since
    ''' lastSaveInFile. It then builds the whole document, renaming dataset files on the way, and
    ''' saves with retries. Save errors show a window and are rethrown.
    ''' </summary>
    Public Sub saveXml(ByVal xmlFileName As String)
        Dim maxTry As Integer

        ' A new file skips the lock wait and the change check and is written directly.
        If File.Exists(xmlFileName) Then
            ' To be written later... the actual file cannot be overwritten.
            ' The 2 versions actual de the xml file are to be merged
            maxTry = 10
            Dim savedOK As Boolean = False
            ' File.Open with only a mode asks for read-write access and no sharing, so it succeeds
            ' only once no other process holds the file open. It is closed again at once.
            For i As Integer = 1 To maxTry
                Try
                    Dim fs As FileStream = File.Open(xmlFileName, FileMode.Open)
                    fs.Close()
                    fs.Dispose()
                    savedOK = True
                Catch ex As Exception
                    ' The seed is the current millisecond (0 to 999), and Next(100, 500) gives a
                    ' pause of 100 to 499 ms.
                    Dim r As New Random(Now.Millisecond)
                    Thread.Sleep(r.Next(100, 500))  ' On attend un peu avant de ressayer
                    Continue For
                End Try
                Exit For
            Next
            Try ' on teste au moins qu'un truc a été écrit
                If savedOK = False Then
                    Throw New System.Exception(Now.ToString & " : Failed to save XML file after 3 attempts")
                End If
            Catch ex As Exception
            End Try


            ' et si le fichier a été updaté entre temps dans une autre instance...
            Dim lastReadWrite As Date = File.GetLastWriteTime(xmlFileName)
            ' Pour l'instant, on détecte la chose et on affiche que
            Dim elapsedTime As TimeSpan = lastReadWrite.Subtract(lastSaveInFile)
            ' For example, with lastSaveInFile at 10:00:00 and the file stamped 10:00:03, the
            ' difference is 3000 ms, so the save is abandoned. A file older than lastSaveInFile
            ' gives a negative value and is overwritten. If lastSaveInFile was never set it holds
            ' DateTime.MinValue, so any existing file is refused.
            If elapsedTime.TotalMilliseconds > 1000 Then
                Dim frm As New CommonTools.frmShowText("Error")
                frm.RichTextBox1.Text = Now.ToString & ": Error saving " & xmlFileName & " (XML File): newLastSaveInFile (" & lastReadWrite & ") <> LastSaveInFile (" & lastSaveInFile & ")"
                frm.Show()
                Return ' on arrête là toute tentative de sauvegarde
            End If

        End If

        Try

            ' The document is built entirely in memory before the file is touched, so a failure
            ' while building leaves the old file as it was.
            Dim XmlDoc As New XmlDocument
            Dim xmlDeclaration As XmlDeclaration = XmlDoc.CreateXmlDeclaration("1.0", "utf-8", String.Empty)
            XmlDoc.AppendChild(xmlDeclaration)
            ' Every other element hangs under this single "datatable" root.
            Dim root As XmlNode = XmlDoc.CreateElement("datatable")
            XmlDoc.AppendChild(root)

            ' readXML reads this back with GetElementsByTagName and converts it to Single.
            CommonTools.XmlTools.appendElemAndValue(XmlDoc, root, "dbVersion", mVersion)
            CommonTools.XmlTools.appendElemAndValue(XmlDoc, root, "dbDescription", Me.mDescription)

            ' From this block readXML reads only webXmlPath. The other fields record who wrote the
            ' file, from where and when.
            Dim extraInfo As XmlNode = XmlDoc.CreateElement("extraInfo")
            root.AppendChild(extraInfo)
            Dim userInfo As XmlNode = XmlDoc.CreateElement("userInfo")
            extraInfo.AppendChild(userInfo)
            CommonTools.XmlTools.appendElemAndValue(XmlDoc, userInfo, "FileName", xmlFileName)
            CommonTools.XmlTools.appendElemAndValue(XmlDoc, userInfo, "lastUpdate", CommonTools.FormatTools.dateToString(Now))
            CommonTools.XmlTools.appendElemAndValue(XmlDoc, userInfo, "webXmlPath", mRemoteXmlFileName)
            CommonTools.XmlTools.appendElemAndValue(XmlDoc, userInfo, "UserName", System.Environment.UserName)
            CommonTools.XmlTools.appendElemAndValue(XmlDoc, userInfo, "MachineName", System.Environment.MachineName)
            CommonTools.XmlTools.appendElemAndValue(XmlDoc, userInfo, "RsBaseDirectory", System.AppDomain.CurrentDomain.BaseDirectory)

            ' Groups are direct children of the root. readXML finds them by tag name wherever they
            ' are.
            For Each grp As Groupe In mGroups

                Dim xmlGrp As XmlNode = XmlDoc.CreateElement("group")
                root.AppendChild(xmlGrp)

                CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlGrp, "groupName", grp.Name)
                CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlGrp, "groupOwner", grp.Owner)
                ' The category is stored as its integer value, which readXML turns back with CInt.
                CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlGrp, "groupCategory", CInt(grp.Category))
                CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlGrp, "groupKey", grp.Key)

                Dim datasets As DataSets = grp.DataSets
                Dim xmlDataSets As XmlNode
                xmlDataSets = XmlDoc.CreateElement("dataSets")
                xmlGrp.AppendChild(xmlDataSets)

                ' Before each dataset is written, its file on disk is renamed so that its name
                ' matches the cleaned description. The dataset's FileName is updated so the XML
                ' records the new name.
                For Each ds As DataSet In datasets
                    ' if file ends with .zip and does not respect the Dataset Description, then rename it
                    Try
                        ' The test uses the name from FullFileName(False), but the file that is
                        ' checked and renamed is the one at OldFullFileName.
                        If LCase(ds.FullFileName(False)).Contains(".zip") Then
                            Dim fi As New System.IO.FileInfo(ds.OldFullFileName)
                            If fi.Exists Then
                                Dim newFilename As String = ""
                                Dim currentDatasetDescription As String
                                ' For example, a file "A.single.zip" gives the current name "A".
                                ' If ReplaceDatasetCharacters turns the description into "B", the
                                ' file becomes "B.single.zip".
                                currentDatasetDescription = fi.Name.Replace(".single", "").Replace(".zip", "")
                                Dim desiredDatasetDescription As String
                                desiredDatasetDescription = ds.Description
                                desiredDatasetDescription = ds.ReplaceDatasetCharacters(desiredDatasetDescription)
                                If currentDatasetDescription = desiredDatasetDescription Then
                                    ' File names are already conform
                                Else
                                    ' Keeps the ".single" part for zipped single files, so only
                                    ' the leading name changes.
                                    If ds.FullFileName(False).Contains(".single") Then
                                        newFilename = desiredDatasetDescription + ".single.zip"
                                    Else
                                        newFilename = desiredDatasetDescription + ".zip"
                                    End If
                                    ' RenameFile takes a bare name and keeps the file in its
                                    ' folder, so ds.FileName is also set to the bare name.
                                    My.Computer.FileSystem.RenameFile(ds.OldFullFileName, newFilename)
                                    ds.FileName = newFilename
                                End If
                            End If
                        End If

                        ' Same rule for ".newFS" names: the suffix is stripped, compared with the
                        ' cleaned description, and put back after renaming.
                        If ds.FullFileName(False).Contains(".newFS") Then
                            Dim fi As New System.IO.FileInfo(ds.OldFullFileName)
                            If fi.Exists Then
                                Dim newFilename As String = ""
                                Dim currentDatasetDescription As String
                                currentDatasetDescription = fi.Name.Replace(".newFS", "")
                                Dim desiredDatasetDescription As String
                                desiredDatasetDescription = ds.Description
                                desiredDatasetDescription = ds.ReplaceDatasetCharacters(desiredDatasetDescription)
                                If currentDatasetDescription = desiredDatasetDescription Then
                                    ' Filenames are already conform
                                Else
                                    newFilename = desiredDatasetDescription + ".newFS"
                                    My.Computer.FileSystem.RenameFile(ds.OldFullFileName, newFilename)
                                    ds.FileName = newFilename
                                End If
                            End If
                        End If

                        ' Same rule for ".single" names; ".single.zip" names took the first rule.
                        If ds.FullFileName(False).EndsWith(".single") Then
                            Dim fi As New System.IO.FileInfo(ds.OldFullFileName)
                            If fi.Exists Then
                                Dim newFilename As String = ""
                                Dim currentDatasetDescription As String
                                currentDatasetDescription = fi.Name.Replace(".single", "")
                                Dim desiredDatasetDescription As String
                                desiredDatasetDescription = ds.Description
                                desiredDatasetDescription = ds.ReplaceDatasetCharacters(desiredDatasetDescription)
                                If currentDatasetDescription = desiredDatasetDescription Then
                                    ' Filenames are already conform
                                Else
                                    newFilename = desiredDatasetDescription + ".single"
                                    My.Computer.FileSystem.RenameFile(ds.OldFullFileName, newFilename)
                                    ds.FileName = newFilename
                                End If
                            End If
                        End If

                    Catch ex As Exception
                    End Try

                    ' Written after any renaming above, so dataSetFileName holds the name now on
                    ' disk.
                    Dim xmlDs As XmlNode = XmlDoc.CreateElement("dataSet")
                    xmlDataSets.AppendChild(xmlDs)

                    CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlDs, "dataSetName", ds.Description)
                    CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlDs, "dataGroup", grp.Name)
                    CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlDs, "dataSetFileName", ds.FileName)
                    CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlDs, "dataSetDateCreated", CommonTools.FormatTools.dateToString(ds.DateCreated))
                    ' Always the fixed value 4, whatever ds.Type holds; readXML assigns it back to
                    ' ds.Type.
                    CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlDs, "dataSetType", 4)
                    CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlDs, "dataSetDateCapture", CommonTools.FormatTools.dateToString(ds.DateCapture))
                    CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlDs, "dataSetDateRecept", CommonTools.FormatTools.dateToString(ds.DateRecept))
                    CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlDs, "dataSetKey", ds.Key)
                    CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlDs, "dataSetLastUpdate", CommonTools.FormatTools.dateToString(ds.LastUpdate))
                    CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlDs, "dataSetFirstDate", CommonTools.FormatTools.dateToString(ds.FirstDate))
                    CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlDs, "dataSetLastDate", CommonTools.FormatTools.dateToString(ds.LastDate))
                    ' Optional on reading: readXML falls back to 1 when this element is missing.
                    CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlDs, "dataSetProbability", ds.Probability)
                    ' Exact Single comparison with the literal 1.002F. readXML does not read this
                    ' element.
                    If mVersion = 1.002F Then
                        CommonTools.XmlTools.appendElemAndValue(XmlDoc, xmlDs, "dataSetMaxTimeSpan", -1)
                    End If
                Next

            Next

            ' Saving the XmlDocument for the server
            maxTry = 3
            Dim savedOK As Boolean = False
            ' Up to three saves, each failure followed by the same random pause of 100 to 499 ms.
            For i As Integer = 1 To maxTry
                Try
                    XmlDoc.Save(xmlFileName)
                    savedOK = True
                    Exit For
                Catch ex As Exception
                    Dim r As New Random(Now.Millisecond)
                    Thread.Sleep(r.Next(100, 500))  ' On attend un peu avant de ressayer
                    Continue For
                End Try
            Next

            ' On failure this block shows a window and rethrows. The outer Catch then shows a
            ' second window and rethrows again to the caller.
            Try
                If savedOK = False Then
                    Throw New System.Exception(Now.ToString & " : Unable to save XML file after 3 trials.")
                End If
                Dim saveTime As DateTime = Date.Now
                ' The file is stamped with the same value that is stored in lastSaveInFile, so the
                ' next saveXml sees a zero difference unless someone else writes in between.
                File.SetLastWriteTime(xmlFileName, saveTime)
                lastSaveInFile = saveTime
            Catch ex As Exception
                Dim frm As New CommonTools.frmShowText("DataBase HTTPDOCS Save Error")
                frm.RichTextBox1.Text = Now.ToString & " : DataBase XML Error saving HTTPDOCS file. Database was saved correctly." & vbLf & ex.ToString
                frm.Show()
                Throw
            End Try
        Catch ex As Exception
            ' On tente d'afficher quelque chose dans la console si c'est possible
            Dim frm As New CommonTools.frmShowText("DataBase XML Save Error")
            frm.RichTextBox1.Text = Now.ToString & " : DataBase XML Error saving XML:" & vbLf & ex.ToString
            frm.Show()
            Throw

        End Try

    End Sub

#End Region

#Region "Read"
    ''' <summary>
    ''' Loads the catalogue from mFileName, choosing the reader by extension. A binary catalogue is
    ''' converted to XML, and the instance is switched to that XML file.
    ''' </summary>
    Friend Sub Read()
        ' Taken before reading, so that saveXml's later comparison uses the file time as it was
        ' when loaded.
        lastSaveInFile = File.GetLastWriteTime(mFileName)
        If UCase(mFileName).EndsWith(".VELRARO") Then
            ' Reading the old VELRARO file
            ' Saves it as XML
            ' Adding the date to the name to ease backups of operations
            If File.Exists(mFileName) Then
                ' Example: "data.velraro" becomes "data_" plus a 12-digit yyyyMMddHHmm stamp plus
                ' ".xml", so each conversion gets its own file and the binary one is kept.
                Dim newXmlFileName As String = IO.Path.ChangeExtension(mFileName, Nothing) + "_" + String.Format("{0:yyyyMMddHHmm}", Date.Now) + ".xml"
                ' The binary file is read first and then written as the new XML. If the read
                ' throws, nothing is converted and mFileName stays unchanged.
                readVELRARO(mFileName)
                saveXml(newXmlFileName)
                ' Switched only after saveXml returns, so later saves go to the XML file, which has
                ' no header for the timer to watch.
                mFileName = newXmlFileName
                ' The XML file carries no binary header for the timer to poll, so polling stops
                ' here.
                mTimer.Enabled = False
                MsgBox("VELRARO Format is now obsolete. It has been transformed to the XML file: " & newXmlFileName)
            End If

        ElseIf UCase(mFileName).EndsWith(".XML") Then
            ' Unlike readVELRARO, readXML adds groups without clearing the existing ones first.
            readXML(mFileName)
        Else
            Dim frm As New CommonTools.frmShowText("Error")
            frm.RichTextBox1.Text = Now.ToString & ": Error opening VELRARO : DataBase.vb Open() could not read VELRARO file... fileName = " & mFileName
            frm.Show()
        End If
    End Sub

    ''' <summary>
    ''' Reads the layout written by CreateFileVELRARO and saveVELRARO, as well as the older layouts:
    ''' a version of 1.001 or less means no keys, and a missing "FirstDate" marker means no first or
    ''' last dates.
    ''' </summary>
    Friend Sub readVELRARO(ByVal VelraroFileName As String)
        Try
            Dim fs As New FileStream(VelraroFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim br As New BinaryReader(fs)
            Try
                Try
                    ' Existing groups are cleared first. An error part-way is logged and passed
                    ' on, so a damaged file is not taken for a whole catalogue.
                    mGroups.ClearInternal()
                    ' The stored GUID becomes the baseline that the timer compares against.
                    mGuid = br.ReadString
                    mLastComputer = br.ReadString
                    mLastUser = br.ReadString
                    mLastDateModified = Date.FromBinary(br.ReadInt64)
                    ' Kept local: it only decides which optional fields to read, and mVersion
                    ' keeps its current value.
                    Dim fileVersion As Single = br.ReadSingle()
                    mDescription = br.ReadString
                    mDateCreated = Date.FromBinary(br.ReadInt64)
                    Dim nGroup As Integer = br.ReadInt32()
                    For i As Integer = 0 To nGroup - 1
                        Dim grpName As String = br.ReadString
                        Dim grpOwner As String = br.ReadString
                        ' The Int32 written for the category converts straight to the enum.
                        Dim grpCateg As GroupeCategoryEnum = br.ReadInt32
                        Dim grp As New Groupe(grpName, grpOwner, grpCateg)
                        Dim grpKey As String
                        ' For example, a version of 1.002 reads a key string here and another
                        ' after each dataset's file name; a version of 1.001 reads neither.
                        If fileVersion > 1.001F Then
                            grpKey = br.ReadString
                            grp.Key = grpKey
                        End If
                        ' The group is added before its datasets are read, and the datasets are
                        ' then attached to it.
                        mGroups.AddInternal(grp)
                        Dim nDS As Integer = br.ReadInt32
                        For j As Integer = 0 To nDS - 1
                            Dim dsName As String = br.ReadString
                            Dim dsDateCapture As DateTime = Date.FromBinary(br.ReadInt64)
                            Dim dsDateRecept As DateTime = Date.FromBinary(br.ReadInt64)
                            Dim dsDateCreation As DateTime = Date.FromBinary(br.ReadInt64)
                            ' In the new layout this string is "FirstDate", followed by an Int64,
                            ' the "LastDate" marker (read and dropped), an Int64 and the file
                            ' name. In the old layout the string is the file name itself, and the
                            ' first and last dates keep the default DateTime.
                            Dim markerOrFileName As String = br.ReadString
                            Dim dsDateFirst As DateTime
                            Dim dsDateLast As DateTime
                            Dim dsFileName As String
                            If markerOrFileName.Contains("FirstDate") Then
                                dsDateFirst = Date.FromBinary(br.ReadInt64)
                                br.ReadString()
                                dsDateLast = Date.FromBinary(br.ReadInt64)
                                dsFileName = br.ReadString
                            Else
                                dsFileName = markerOrFileName
                            End If
                            Dim ds As New DataSet(dsName, dsDateCapture, dsDateRecept)
                            Dim dsKey As String
                            If fileVersion > 1.001F Then
                                dsKey = br.ReadString
                                ds.Key = dsKey
                            End If
                            ds.DateCreated = dsDateCreation
                            ' Only the catalogue entry is loaded here; the dataset's own data is
                            ' not read.
                            ds.IsInMemory = False
                            grp.DataSets.AddInternal(ds)
                            ds.FileName = dsFileName
                            ds.FirstDate = dsDateFirst
                            ds.LastDate = dsDateLast
                        Next
                    Next
                    Debug.Print("Lecture de la BD à " & Now.ToString)
                Catch ex As Exception
                    Debug.Print("Erreur interne dans le Read à " & Now.ToString)
                    Throw
                End Try
            Finally
                ' Runs even when reading fails part-way, so the file handle is released before the
                ' exception is passed on.
                br.Close()
                fs.Close()
                fs.Dispose()
            End Try
        Catch ex As Exception
            Debug.Print("Erreur dans le Read à " & Now.ToString & " " & ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Loads the XML catalogue with up to three attempts and appends its groups and datasets to
    ''' mGroups.
    ''' </summary>
    Friend Sub readXML(ByVal xmlFileName As String)
        Dim XmlDoc As New XmlDocument

        Dim maxTry As Integer = 3
        Dim xmlRead As Boolean = False
        For i As Integer = 1 To maxTry
            Try
                XmlDoc.Load(xmlFileName)
                xmlRead = True
            Catch ex As Exception
                Dim r As New Random(Now.Millisecond)
                Thread.Sleep(r.Next(100, 500))  ' On attend un peu avant de ressayer
                Continue For
            End Try
            Exit For
        Next
        Try
            If xmlRead = False Then
                Dim err As String = Now.ToString + " : DataBase XML Read failed after 3 attempts : " + xmlFileName
                Throw New System.Exception(err)
            End If
        Catch ex As Exception
            ' On n'a pas trouve le fichier
        End Try

        ' The element text is converted implicitly to Single.
        mVersion = XmlDoc.GetElementsByTagName("dbVersion").Item(0).ChildNodes(0).Value
        mDescription = XmlDoc.GetElementsByTagName("dbDescription").Item(0).ChildNodes(0).Value

        ' File in which the xml should be saved for the remote server
        ' It is used to update the XML when correcting errors in the program
        Dim xn As XmlNode = XmlDoc.GetElementsByTagName("webXmlPath").Item(0)
        mRemoteXmlFileName = xn.ChildNodes(0).Value

        ' GetElementsByTagName searches the whole document, so "group" elements are found at any
        ' depth.
        Dim xmlGroup As XmlNodeList = XmlDoc.GetElementsByTagName("group")
        For i As Integer = 0 To xmlGroup.Count - 1
            ' Each value is the text node of the first child element with that name inside the
            ' group.
            Dim groupName As String = (xmlGroup(i)("groupName")).ChildNodes(0).Value
            Dim groupOwner As String = (xmlGroup(i)("groupOwner")).ChildNodes(0).Value
            Dim groupCategory As String = (xmlGroup(i)("groupCategory")).ChildNodes(0).Value
            Dim groupKey As String = (xmlGroup(i)("groupKey")).ChildNodes(0).Value
            ' The category text goes through CInt to become the enum value that saveXml wrote.
            Dim grp As New Groupe(groupName, groupOwner, CInt(groupCategory))
            grp.Key = groupKey
            mGroups.AddInternal(grp)

            ' datasets 
            Dim xmlDataSets As XmlNode = xmlGroup(i).Item("dataSets")
            ' Every child node of dataSets is treated as a dataSet element.
            For j As Integer = 0 To xmlDataSets.ChildNodes.Count - 1
                Dim xmlDs As XmlNode = xmlDataSets.ChildNodes.Item(j)
                Dim dataSetName As String = xmlDs.Item("dataSetName").ChildNodes(0).Value
                Dim dsDateCapture As String = xmlDs.Item("dataSetDateCapture").ChildNodes(0).Value
                Dim dsDateRecept As String = xmlDs.Item("dataSetDateRecept").ChildNodes(0).Value
                Dim dsCreatedOn As String = xmlDs.Item("dataSetDateCreated").ChildNodes(0).Value
                Dim dsType As String = xmlDs.Item("dataSetType").ChildNodes(0).Value
                Dim dsFileName As String = xmlDs.Item("dataSetFileName").ChildNodes(0).Value
                Dim dsKey As String = xmlDs.Item("dataSetKey").ChildNodes(0).Value
                Dim dsLastUpdate As String = xmlDs.Item("dataSetLastUpdate").ChildNodes(0).Value
                Dim dsFirstDate As String = xmlDs.Item("dataSetFirstDate").ChildNodes(0).Value
                Dim dsLastDate As String = xmlDs.Item("dataSetLastDate").ChildNodes(0).Value
                Dim dsProbability As String
                Try
                    ' A missing element makes Item return Nothing, which throws and lands in the
                    ' fallback below.
                    dsProbability = xmlDs.Item("dataSetProbability").ChildNodes(0).Value
                Catch ex As Exception
                    ' On fait avec...on prend pour 100% de chances que le système soit OK
                    dsProbability = 1
                End Try

                ' Uses the parameterless constructor and sets each property, unlike readVELRARO,
                ' which passes name and dates to the constructor.
                Dim ds As New DataSet
                ds.Description = dataSetName

                ' Dates are parsed with the same CommonTools formatter that saveXml used to write
                ' them.
                ds.DateCapture = CommonTools.FormatTools.stringToDate(dsDateCapture)
                ds.DateRecept = CommonTools.FormatTools.stringToDate(dsDateRecept)
                ds.DateCreated = CommonTools.FormatTools.stringToDate(dsCreatedOn)
                ds.Type = dsType
                ds.FileName = dsFileName
                ds.Key = dsKey
                ds.LastUpdate = CommonTools.FormatTools.stringToDate(dsLastUpdate)
                ds.FirstDate = CommonTools.FormatTools.stringToDate(dsFirstDate)
                ds.LastDate = CommonTools.FormatTools.stringToDate(dsLastDate)
                ' The string is converted implicitly to the property's type.
                ds.Probability = dsProbability
                ds.IsInMemory = False

                ' AddInternal is the same call that readVELRARO uses to attach datasets it has
                ' loaded.
                grp.DataSets.AddInternal(ds)

            Next

        Next

    End Sub
#End Region

#Region "WriteToSQL/ReadFromSQL"
    ''' <summary>
    ''' Pushes each dataset's file and dates to the SQL table. Each dataset is keyed by the
    ''' catalogue description, group name, dataset description and catalogue file name.
    ''' </summary>
    Public Sub writeToSQL(ByVal xmlFilePath As String)
        Dim dbDescription As String = Description
        Dim dbXmlFile As String = FileName

        For Each grp As Groupe In mGroups
            Dim groupName As String = grp.Name
            Dim xmlDS As DataSets = grp.DataSets()
            For Each ds As DataSet In xmlDS
                Dim dsDescription As String = ds.Description
                Dim dsFile As String = ds.FileName

                ' Fetches the matching SQL record, or creates one with the values passed here.
                Dim sqlDataset = SqlEngine.Models.sqlDatasetElement.getOrCreate(dbDescription, groupName, dsDescription, dbXmlFile, dsFile, False, ds.FirstDate, ds.LastDate, ds.LastUpdate, ds.DateCreated)

                ' if file binaryPath, firstDate, lastDate or lastUpdate are different in the bD, update database
                If sqlDataset.binary_path <> dsFile Or
                                    sqlDataset.first_date <> ds.FirstDate Or sqlDataset.last_date <> ds.LastDate Or
                                    sqlDataset.updated_on <> ds.LastUpdate Or sqlDataset.created_on <> ds.DateCreated Then
                    ' All five columns are copied whenever any one differs, and a single save
                    ' writes them.
                    sqlDataset.binary_path = dsFile
                    sqlDataset.first_date = ds.FirstDate
                    sqlDataset.last_date = ds.LastDate
                    sqlDataset.updated_on = ds.LastUpdate
                    sqlDataset.created_on = ds.DateCreated
                    ' Datasets whose SQL record already matches cause no write.
                    sqlDataset.save("")
                End If
            Next

        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the groups from the SQL records stored for this catalogue path. It does not read
    ''' the XML file itself.
    ''' </summary>
    Friend Sub readFromSQL(ByVal xmlFilePath As String)
        If xmlFilePath Is Nothing Then Return

        Dim xmlFile As New IO.FileInfo(xmlFilePath)
        Dim binaryFromPath As String = xmlFile.Directory.FullName

        ' get record from the SQL database and create datasets

        Dim records As Dictionary(Of String, Object)

        Dim sqlHandler As New SqlEngine.Models.sqlDatasetElement
        ' Escapes the path for the SQL literal by doubling backslashes and single quotes. For
        ' example, C:\db\a.xml becomes velraro_path='C:\\db\\a.xml'.
        records = sqlHandler.GetSelectedRecords("velraro_path='" & xmlFilePath.Replace("\", "\\").Replace("'", "''") & "'", "")

        ' If no datasets for this DB : Close DB
        If records.Count = 0 Then
            ' With no records the current groups are cleared and the timer disposed, and mFileName
            ' is left as it was.
            Close()
            Return
        End If

        mFileName = xmlFilePath
        ' The description comes from the first record's app_name; all records are assumed to share
        ' it.
        mDescription = records.First.Value.app_name

        ' create local sorted list of datasets by group
        Dim groups As New Dictionary(Of String, DataSets)

        For Each sqlRecord In records.Values
            Dim sqlDatasetElement As SqlEngine.Models.sqlDatasetElement = CType(sqlRecord, SqlEngine.Models.sqlDatasetElement)

            ' init group object
            Dim groupName As String = sqlDatasetElement.group_name
            Dim dataset As New DataSet With {
                            .IsInMemory = False ' dataset is closed !
                        }

            ' init dataset object      
            dataset.Description = sqlDatasetElement.dataset_full_name
            dataset.FileName = sqlDatasetElement.binary_path
            dataset.FirstDate = sqlDatasetElement.first_date
            dataset.LastDate = sqlDatasetElement.last_date
            dataset.LastUpdate = sqlDatasetElement.updated_on
            dataset.DateCreated = sqlDatasetElement.created_on
            ' SQL has no reception date, so the creation date is used for it too.
            dataset.DateRecept = sqlDatasetElement.created_on

            ' add dataset to the sorted list
            If Not groups.ContainsKey(groupName) Then groups.Add(groupName, New DataSets)
            groups.Item(groupName).Add(dataset, True)
        Next

        ' add sorted datasets to the DB groups

        '   erase existing DB groups
        mGroups = New Groupes
        mGroups.DataBase = Me
        For Each group In groups
            ' Groups rebuilt from SQL get "sql" as owner and category None, since neither is
            ' stored in the records.
            Dim dbGroup As New Groupe(group.Key, "sql", GroupeCategoryEnum.None)
            For Each ds As DataSet In group.Value
                dbGroup.DataSets.Add(ds, True) ' Adding DataSet
            Next

            mGroups.Add(dbGroup, True) ' Adding Groupe
        Next
        ' Uses FileName, which was set to xmlFilePath above, so the stamp matches the XML file for
        ' saveXml's check.
        lastSaveInFile = File.GetLastWriteTime(FileName)

    End Sub
#End Region

#Region "Close"
    ''' <summary>
    ''' Detaches every dataset and group from its parents, closes each dataset, empties the
    ''' collection and disposes the timer.
    ''' </summary>
    Public Sub Close()
        For Each grp As Groupe In mGroups
            For Each ds As DataSet In grp.DataSets
                ds.Groupe = Nothing
                ds.Close()
                ds = Nothing
            Next
            grp.DataSets.Groupe = Nothing
            grp.DataBase = Nothing
        Next
        mGroups.DataBase = Nothing
        mGroups.Clear()
        ' The timer is disposed and set to Nothing, so no further server checks run after Close.
        If (Not mTimer Is Nothing) Then
            mTimer.Dispose()
            mTimer = Nothing
        End If
        ' Forces a collection so the closed datasets' memory can be reclaimed straight away.
        GC.Collect()
    End Sub
#End Region

#Region "Timer"
    ''' <summary>
    ''' Re-reads only the binary header of mFileName. When the GUID differs from this instance's
    ''' last write or read, the catalogue is reloaded, the edit is logged and ChangesOnServer is
    ''' raised.
    ''' </summary>
    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mTimer.Tick
        Debug.Print("Controle de modif sur le serveur à " & Now.ToString)
        Try
            ' FileShare.ReadWrite lets the header be read while another instance has the file open
            ' for writing.
            Using fs As New FileStream(mFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim br As New BinaryReader(fs)
                Dim lastGuid As String = br.ReadString
                ' These fields are refreshed on every tick, so LastEdition shows the latest header
                ' even when nothing changed.
                mLastComputer = br.ReadString
                mLastUser = br.ReadString
                mLastDateModified = Date.FromBinary(br.ReadInt64)
                ' The GUID is taken over before reloading, so the same foreign write is not
                ' detected twice.
                If lastGuid <> mGuid Then
                    mGuid = lastGuid
                    ' la BD a été modifiée par un autre utilisateur

                    Debug.Print("Change On Server at" & mLastDateModified.ToString)

                    ' Read on a binary file converts it to XML, switches mFileName and disables
                    ' the timer, so polling stops after the first detected change.
                    Read()
                    mEvents.Add(New EventEntry(mLastDateModified, "Edition sur le Serveur", "By " & mLastUser & " On " & mLastComputer))
                    RaiseEvent ChangesOnServer(mLastUser, mLastComputer, mLastDateModified)
                Else
                    Debug.Print("No change on Server at " & mLastDateModified.ToString)
                End If
                br.Close()
            End Using
        Catch ex As Exception
            ' Tick errors, such as a missing or locked file, are only printed, and polling
            ' continues.
            Debug.Print("Erreur dans le controle du serveur à " & Now.ToString)
        End Try
    End Sub
#End Region

#Region "Recover from files"
    ''' <summary>
    ''' Scans every file in a fixed folder, loads each one as a dataset, and writes one
    ''' tab-separated report line per readable file. Each line holds a first-seen flag, the
    ''' description, the file name, the size and the station names.
    ''' </summary>
    Sub RecoverFromBinaryFiles()
        Dim dbDir As New IO.DirectoryInfo("x:\BD_XML")
        Using out As New System.IO.StreamWriter("X:\BDXML_RECOVER.txt")
            Dim resultsPaths As New Generic.Dictionary(Of String, String)
            Dim line As String = ""
            Dim pathAll As String = ""
            ' Kept as the text "True" or "False" because it is written straight into the report
            ' line.
            Dim first As String = "False"

            ' Files that fail to load or have no stations throw inside the Try and are skipped
            ' without a line.
            For Each fi As System.IO.FileInfo In dbDir.GetFiles

                If Not fi.Exists Then Continue For

                Try
                    Dim ds As New DataSet
                    ds.FileName = fi.FullName
                    ds.Read(False, Nothing)

                    ' Datasets whose first station name contains any of the listed substrings are
                    ' closed and left out of the report.
                    If ds.Stations(0).Name.Contains("ARPEGE") Or ds.Stations(0).Name.Contains("AROME") Or ds.Stations(0).Name.Contains("COSMO7") Or ds.Stations(0).Name.Contains("COSMO2") Or ds.Stations(0).Name.Contains("ECMWF") Or ds.Stations(0).Name.Contains("10003") Or ds.Stations(0).Name.Contains("LEPS") Then
                        ds.Close()
                        Continue For
                    End If

                    pathAll = ""
                    For i As Integer = 0 To ds.Stations.Count - 1
                        ' For example, stations "A" and "B" give "A;B;", and this string is the
                        ' key used to spot repeated station lists.
                        pathAll = pathAll & ds.Stations(i).Name & ";"
                    Next
                    ' The first file with a given station list is flagged True and later ones
                    ' False.
                    If Not resultsPaths.ContainsKey(pathAll) Then
                        resultsPaths.Add(pathAll, line)
                        first = "True"
                    Else
                        first = "False"
                    End If
                    line = first & vbTab & ds.Description & vbTab & fi.Name & vbTab & fi.Length & vbTab & pathAll
                    out.WriteLine(line)
                    ' Each line is flushed as it is written, so the report keeps what was gathered
                    ' even if a later file stops the scan.
                    out.Flush()
                    ds.Close()

                Catch ex As Exception
                End Try
            Next
            out.Close()
        End Using
    End Sub
#End Region

End Class
