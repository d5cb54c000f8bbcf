Imports BraviNo
Imports CommonTools.GlobalVariables

''' <summary>
''' BraviNoExample database.xml schema.txt values.txt: creates (or opens) the database, fills a
''' dataset named after the values file from the schema and values text files, saves it, opens
''' the database again and prints what each sensor holds.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: BraviNoExample database.xml schema.txt values.txt")
            ' Exit codes: 2 for a wrong argument count, 1 for a missing or empty input, a rejected
            ' schema or a failed import, and 0 on success.
            Return 2
        End If
        Dim dbFile As String = Path.GetFullPath(args(0))
        For Each inputFile As String In {args(1), args(2)}
            ' Only the two text inputs are checked here. The database file may be absent; it is
            ' then created by NewDataBase.
            If Not File.Exists(inputFile) OrElse New FileInfo(inputFile).Length = 0 Then
                Console.Error.WriteLine("Missing or empty input file: " & inputFile)
                Return 1
            End If
        Next
        ExecutionVariables.isModeConsole = True

        ' Directory.CreateDirectory does nothing when the folder already exists, so this is
        ' harmless on later runs.
        Directory.CreateDirectory(Path.GetDirectoryName(dbFile))
        Dim engine As New Engine
        Dim db As DataBase = If(File.Exists(dbFile), engine.Open(dbFile), engine.NewDataBase(dbFile))
        ' Each Add is guarded by Find, so running again with the same values file reuses the group
        ' and the dataset instead of adding duplicates.
        If db.Groups.Find("Example") Is Nothing Then db.Groups.Add(New Groupe("Example", "example", GroupeCategoryEnum.Real))
        Dim group As Groupe = db.Groups.Find("Example")
        Dim name As String = Path.GetFileNameWithoutExtension(args(2))
        If group.DataSets.Find(name) Is Nothing Then group.DataSets.Add(New DataSet(name, Now, Now))
        Dim ds As DataSet = group.DataSets.Find(name)

        ' Any text other than "OK" is the message to report, and it is printed as is.
        Dim result As String = ds.ValidateSchema(args(1))
        If result <> "OK" Then
            Console.Error.WriteLine(result)
            Return 1
        End If
        Try
            ds.ImportFromText(args(2))
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        ds.Update(False)

        ' A fresh Open reads the saved file back, so the figures printed come from what was
        ' written, not from ds in memory. The dataset is looked up by its path in the form
        ' "group;dataset".
        Dim reopened As DataSet = engine.Open(dbFile).FindDataSet("Example;" & name)
        For Each station As Station In reopened.Stations
            For Each sensor As Sensor In station.Sensors
                Console.WriteLine("{0} / {1}: {2} values from {3:yyyy-MM-dd HH:mm} to {4:yyyy-MM-dd HH:mm}, mean {5:0.###}",
                                  station.Name, sensor.Description, sensor.Count, sensor.FirstTime, sensor.LastTime, sensor.MeanValue)
            Next
        Next
        Return 0
    End Function
End Module
