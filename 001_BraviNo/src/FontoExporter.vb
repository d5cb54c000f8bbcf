' Exports one DataSet by running DbManager.exe from the 'dbmanager' folder under the application
' base directory. Export gathers named arguments from the dataset, its group and that group's
' database, and flattens them into one command line. It then runs the tool hidden, waits for it
' and prints the elapsed time. The dataset must be attached to a group that has a DataBase. A
' missing executable or a non-zero exit code raises an exception.
Imports System.Diagnostics
Imports System.IO
Imports System.Text.RegularExpressions


Friend Module FontoExporter
    Public Sub Export(ByVal dataset As DataSet)
        Dim stopWatch As Stopwatch = New Stopwatch
        stopWatch.Start()
        Console.Write("Exporting to fonto ... ")

        Dim cmd = GetFontoCmdDict(dataset)
        Dim cmdStr As String = GetCmdAsString(cmd)
        ExecuteFontoExport("-t ""rsExportServer2"" " + cmdStr)

        ' Prints whole seconds: 2600 ms prints 3.
        Console.WriteLine("Done! (elapsed time: {0} seconds)", Math.Round(stopWatch.ElapsedMilliseconds / 1000))

    End Sub
    Private Function GetFontoCmdDict(ByVal dataset As DataSet) As Dictionary(Of String, String)

        Dim cmd = New Dictionary(Of String, String)
        cmd.Add("appName", dataset.Groupe.DataBase.Description)
        cmd.Add("groups", dataset.Groupe.Name)
        cmd.Add("dataset", dataset.Description)
        cmd.Add("file", dataset.FileName) ' Use dataset.FileName instead of dataset(true), so we dont need the useFullPath-parameter in fonto.
        cmd.Add("first_date", FormatDateAsFontoString(dataset.FirstDate))
        cmd.Add("last_date", FormatDateAsFontoString(dataset.LastDate))
        cmd.Add("update_date", FormatDateAsFontoString(dataset.LastUpdate))

        cmd.Add("forceReinsertion", "true")

        Return cmd

    End Function
    Private Function FormatDateAsFontoString(ByVal time As Date) As String
        Return String.Format("{0:dd.MM.yyyy HH:mm:ss}", time)
    End Function
    ''' <summary>
    ''' Each entry becomes its key followed by its quoted value, with the pairs joined by spaces,
    ''' for example: appName "Sales" groups "G1".
    ''' </summary>
    Private Function GetCmdAsString(ByVal cmd As Dictionary(Of String, String)) As String

        Dim l As List(Of String) = New List(Of String)

        For Each d As KeyValuePair(Of String, String) In cmd
            l.Add(String.Format("{0} {1}", d.Key, QuoteArgument(d.Value)))
        Next

        Return String.Join(" ", l)

    End Function

    ''' <summary>
    ''' Quotes a value so a Windows command-line parser reads it back unchanged. Backslashes before
    ''' a quote are doubled and the quote is escaped. Trailing backslashes are doubled so they
    ''' cannot escape the closing quote. For example C:\dir\ becomes "C:\dir\\", and Nothing becomes
    ''' "".
    ''' </summary>
    Private Function QuoteArgument(ByVal value As String) As String
        If value Is Nothing Then Return """"""
        Dim escaped As String = Regex.Replace(value, "(\\*)""", "$1$1\""")
        escaped = Regex.Replace(escaped, "(\\+)$", "$1$1")
        Return """" & escaped & """"
    End Function

    Private Sub ExecuteFontoExport(ByVal cmd As String)

        Dim workingDir As String = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "dbmanager")
        Dim dbmanager = Path.Combine(workingDir, "DbManager.exe")
        Dim logfile = Path.Combine(workingDir, "logfile.txt")

        If Not File.Exists(dbmanager) Then
            Throw New Exception(String.Format("File '{0}' does not exist.", dbmanager))
        End If

        Dim startInfo As ProcessStartInfo = New ProcessStartInfo
        startInfo.FileName = dbmanager
        startInfo.Arguments = cmd
        startInfo.CreateNoWindow = True
        startInfo.UseShellExecute = True

        startInfo.WindowStyle = ProcessWindowStyle.Hidden

        Dim returnProcess = Process.Start(startInfo)

        ' The exit code is read only after the process has ended. The log file is only named in
        ' the error message and is never read here.
        returnProcess.WaitForExit()

        Dim result = returnProcess.ExitCode
        returnProcess.Dispose()

        If result <> 0 Then
            Throw New Exception(String.Format("Fonto export exited with a code <> 0. Check dbmanager logfile for details: '{0}'", logfile))
        End If

    End Sub


End Module
