Imports System.Math
Imports System.IO
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Tar
Imports ICSharpCode.SharpZipLib.GZip
Imports ICSharpCode.SharpZipLib.Zip


Public Module ExportUtils

    ''' <summary>
    ''' Shared module state, starting as this machine's separator. copyFilesFolder2Folder
    ''' overwrites it, so a later uploadAllFilesToFTP splits paths on whichever separator the
    ''' last copy detected.
    ''' </summary>
    Public Property pathSeparator As String = Path.DirectorySeparatorChar

    ''' <summary>
    ''' Uploads all files in a directory to an FTP path
    ''' </summary>
    ''' <param name="sourceFolder"></param>
    ''' <param name="ftpAdress"></param>
    ''' <param name="user"></param>
    ''' <param name="passwd"></param>
    ''' <param name="timeOut"></param>
    ''' <remarks></remarks>
    Public Sub uploadAllFilesToFTP(ByVal sourceFolder As String, ByVal ftpAdress As String, ByVal user As String, ByVal passwd As String, ByVal timeOut As Integer)
        Dim filePaths() As String = Directory.GetFiles(sourceFolder)
        ' Sorting fixes the upload order to name order instead of file system order.
        Array.Sort(filePaths)
        For i = 0 To filePaths.Length - 1

            Dim filepath As String = filePaths(i)
            ' Only the first character of pathSeparator is used as the split character. For
            ' example, "C:\out\a.csv" gives "a.csv".
            Dim filePathArray As String() = filepath.Split(pathSeparator)
            Dim filename As String = filePathArray(filePathArray.Length - 1)

            ' KeepAlive True lets consecutive uploads reuse the same FTP control connection.
            uploadFileToFTP(filepath, ftpAdress + "/" + filename, user, passwd, True, timeOut)
        Next

    End Sub

    ''' <summary>
    ''' Uploads a file to a FTP destination
    ''' </summary>
    ''' <param name="filepath">File path</param>
    ''' <param name="ftpAdress">FTP file destination path</param>
    ''' <param name="user"></param>
    ''' <param name="passwd"></param>
    ''' <remarks></remarks>
    Public Sub uploadFileToFTP(filepath As String, ftpAdress As String, user As String, passwd As String, keepAlive As Boolean, timeOut As Integer)

        'create a client to the ftp parent directory where you want to transfer the file
        Dim client As Net.FtpWebRequest = Net.WebRequest.Create(ftpAdress)
        client.Credentials = New Net.NetworkCredential(user, passwd)
        client.Method = Net.WebRequestMethods.Ftp.UploadFile
        client.KeepAlive = keepAlive
        ' Timeout is in milliseconds and covers opening the request stream. WriteTimeout below
        ' covers the write itself.
        client.Timeout = timeOut

        'read the file's bytes into the client stream
        Dim file As Byte() = IO.File.ReadAllBytes(filepath)

        ' The whole file is already in memory, so very large files need enough memory to hold
        ' them.
        Using os As System.IO.Stream = client.GetRequestStream()
            os.WriteTimeout = timeOut
            os.Write(file, 0, file.Length)
            ' Closing the request stream is what ends the FTP transfer.
            os.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Copies all files contained in folder to another folder
    ''' </summary>
    ''' <param name="sourceFolder"></param>
    ''' <param name="destinationFolder"></param>
    ''' <remarks></remarks>
    Public Sub copyFilesFolder2Folder(ByVal sourceFolder As String, ByVal destinationFolder As String)
        Dim filesArray() As String = Directory.GetFiles(sourceFolder)
        Array.Sort(filesArray)

        For i = 0 To filesArray.Length - 1

            Dim filePath As String = filesArray(i)
            ' The separator is detected from each path. A backslash wins when both kinds
            ' appear, and the choice is kept in the shared pathSeparator.
            If filePath.Contains("\") Then
                pathSeparator = "\"
            ElseIf filePath.Contains("/") Then
                pathSeparator = "/"
            End If

            Dim filePathArray As String() = filePath.Split(pathSeparator)
            Dim filename As String = filePathArray(filePathArray.Length - 1)

            ' An existing file of the same name is overwritten. destinationFolder must already
            ' exist.
            File.Copy(filePath, destinationFolder + pathSeparator + filename, True)

        Next

    End Sub

    ''' <summary>
    ''' Deletes all files matching filter in folder
    ''' </summary>
    ''' <param name="folderToClean">Folder to be cleaned, path from application</param>
    ''' <param name="filter">Files filter : "*.txt", use of Like operator. Sort of Regular expression</param>
    ''' <remarks></remarks>
    Public Sub deleteFilesInFolder(ByVal folderToClean As String, ByVal filter As String)
        ' filter is a GetFiles wildcard pattern (* and ?). A three-letter extension such as
        ' "*.zip" also matches longer extensions that start with it.
        Dim filesArray() As String = Directory.GetFiles(folderToClean, filter)
        For i As Integer = 0 To filesArray.Length - 1
            Try
                File.Delete(filesArray(i))
            Catch ex As Exception
                ' The first failure stops the loop. Earlier files stay deleted, and the new
                ' exception keeps only the path, not the original message.
                Throw New Exception("Error deleting file " + filesArray(i))
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Delete all files in current folder and sub folders. If DeleteStartPath is true , Start path folder is also deleted
    ''' </summary>
    ''' <param name="StartPath"></param>
    ''' <param name="deleteStartPath"></param>
    ''' <remarks></remarks>
    Public Sub DeleteAllSubFolders(ByVal StartPath As String, ByVal deleteStartPath As Boolean)

        Dim DirInfo As New DirectoryInfo(StartPath)
        Dim subDirectories() As DirectoryInfo = DirInfo.GetDirectories
        Dim FI As FileInfo
        Dim FilesToDelete() As FileInfo = DirInfo.GetFiles
        Dim DirI As DirectoryInfo
        ' Subfolders are always removed, whatever deleteStartPath says. Only the start folder
        ' itself depends on the flag.
        For Each DirI In subDirectories
            Call DeleteAllSubFolders(DirI.FullName, True)
        Next
        For Each FI In FilesToDelete
            FI.Delete()
        Next
        If deleteStartPath Then
            ' Succeeds only because the folder is empty by this point. A read-only file makes
            ' FI.Delete throw first.
            DirInfo.Delete()
        End If

    End Sub

    ''' <summary>
    ''' Pkzips all files in a directory
    ''' </summary>
    ''' <param name="directoryToCompress"></param>
    ''' <param name="destinationZipFileName"></param>
    ''' <remarks></remarks>
    Public Sub zipFilesFromDirectory(ByVal directoryToCompress As String, ByVal destinationZipFileName As String)

        Dim startInfo As New ProcessStartInfo
        ' BaseDirectory ends with a separator, so zip.exe must sit beside the application's
        ' files.
        startInfo.FileName = AppDomain.CurrentDomain.BaseDirectory() + "zip.exe"
        If Not File.Exists(startInfo.FileName) Then
            Throw New Exception(startInfo.FileName + " was not found")
        End If
        startInfo.WorkingDirectory = directoryToCompress
        ' The arguments are not quoted, so destinationZipFileName must contain no spaces. A
        ' relative name is resolved against directoryToCompress.
        startInfo.Arguments = destinationZipFileName + " *.*"
        startInfo.WindowStyle = ProcessWindowStyle.Hidden
        Dim p As Process
        ' Returns without waiting, so the archive may still be being written when the caller
        ' continues.
        p = Process.Start(startInfo)
        p.Dispose()

    End Sub

    ''' <summary>
    ''' Extract a tgz archive
    ''' </summary>
    ''' <param name="filePath">Tgz archive file path</param>
    ''' <param name="outputDirectory">Directory to save the deflated files</param>
    ''' <remarks></remarks>
    Function ExtractTGZ(ByVal filePath As String, ByVal outputDirectory As String) As String
        Try
            Using stream As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using gzip As GZipInputStream = New GZipInputStream(stream)

                    Dim tarArchive As TarArchive = TarArchive.CreateInputTarArchive(gzip)
                    ' Existing files in outputDirectory are overwritten, and file contents are
                    ' extracted byte for byte.
                    tarArchive.SetKeepOldFiles(False)
                    tarArchive.AsciiTranslate = False
                    tarArchive.SetUserInfo(0, "", 0, "None")
                    tarArchive.ExtractContents(outputDirectory)
                    tarArchive.Close()

                End Using
            End Using
            ' Failures never throw here. Callers must compare the result with "OK".
            Return "OK"

        Catch ex As Exception
            Return "Erreur d'extraction de l'archive tgz : " + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Gunzip a file
    ''' </summary>
    ''' <param name="gunzipPath">Gzip/GunZip/Zip directory</param>
    ''' <param name="filePath">gz Zipped file</param>
    ''' <remarks></remarks>
    Public Sub UnZipFile(ByVal gunzipPath As String, ByVal filePath As String)
        Dim p As New System.Diagnostics.ProcessStartInfo
        p.FileName = gunzipPath + "gunzip"
        Dim fileInfoObject As IO.FileInfo = New IO.FileInfo(filePath)
        p.WorkingDirectory = fileInfoObject.Directory.FullName
        ' The name is quoted so that spaces survive. -f makes gunzip replace an existing
        ' output file.
        p.Arguments = "-f """ + fileInfoObject.Name + """"
        p.WindowStyle = ProcessWindowStyle.Hidden
        Dim gunZipProcess As New Process
        Try
            gunZipProcess = Process.Start(p)
            ' Waits at most 10000 ms (10 s).
            gunZipProcess.WaitForExit(10000)
        Catch ex As Exception
            gunZipProcess.Close()
            gunZipProcess.Dispose()
            Dim message As String = ex.Message + ex.StackTrace
            Throw New Exception("Process gunzip.exe threw an exception: " + message)
        End Try
        ' On timeout the process is killed and waited for. Partly written output may remain.
        If Not gunZipProcess.HasExited Then
            gunZipProcess.Kill()
            gunZipProcess.WaitForExit()
            gunZipProcess.Dispose()
            Throw New Exception("Process gunzip.exe did not finish its work")
        End If
        gunZipProcess.Dispose()
    End Sub

    ''' <summary>
    ''' GunzipPath all files in a directory
    ''' </summary>
    ''' <param name="gunzipPath">Gzip/GunZip/Zip directory</param>
    ''' <param name="filesPath">Files path</param>
    ''' <remarks></remarks>
    Public Sub UnZipPath(ByVal gunzipPath As String, ByVal filesPath As String)
        Dim p As New System.Diagnostics.ProcessStartInfo
        p.FileName = gunzipPath + "gunzip"
        p.WorkingDirectory = filesPath
        ' No shell expands "*.gz", so the pattern reaches gunzip unchanged and gunzip must
        ' expand it.
        p.Arguments = "-f *.gz"
        p.WindowStyle = ProcessWindowStyle.Hidden
        Dim gunZipProcess As New Process
        Try
            gunZipProcess = Process.Start(p)
            gunZipProcess.WaitForExit(10000)
        Catch ex As Exception
            gunZipProcess.Close()
            gunZipProcess.Dispose()
            Dim message As String = ex.Message + ex.StackTrace
            Throw New Exception("Process gunzip.exe threw an exception: " + message)
        End Try
        If Not gunZipProcess.HasExited Then
            gunZipProcess.Kill()
            gunZipProcess.WaitForExit()
            gunZipProcess.Dispose()
            Throw New Exception("Process gunzip.exe did not finish its work")
        End If
        gunZipProcess.Dispose()
    End Sub

    ''' <summary>
    ''' Unzips a file or path
    ''' </summary>
    ''' <param name="zipExePath">Path where Pkzip executable is</param>
    ''' <param name="zipFilePath">Path of file or directory containing ALL files to unzip</param>
    ''' <param name="destinationPath">Destination zipped files</param>
    ''' <remarks></remarks>
    Public Sub UnZipFileOrPath(ByVal zipExePath As String, ByVal zipFilePath As String, Optional ByVal destinationPath As String = Nothing)
        Dim filesList As New Generic.List(Of String)
        Try
            ' This test ignores case, while the directory scan below is case-sensitive. Any
            ' path containing ".zip" counts, for example "a.zip.bak".
            If zipFilePath.ToLower.Contains(".zip") Then
                filesList.Add(zipFilePath)
            Else
                Dim directoryInfo As New IO.DirectoryInfo(zipFilePath)
                Dim fileInfoList() As FileInfo = directoryInfo.GetFiles()
                For Each fi As FileInfo In fileInfoList
                    If fi.Name.Contains(".zip") Then filesList.Add(fi.FullName)
                Next
            End If
            ' The default destination is the parent of zipFilePath. "D:/in/a.zip" and
            ' "D:\in\batch" both give "D:\in\"; "D:\in\" gives "D:\in\" too.
            If destinationPath Is Nothing Then
                destinationPath = ""
                zipFilePath = zipFilePath.Replace("/", "\")
                Dim splittedZipFilePath() As String = zipFilePath.Split("\")
                For i As Integer = 0 To splittedZipFilePath.Length - 2
                    destinationPath = destinationPath + splittedZipFilePath(i) + "\"
                Next
            End If
        Catch ex As Exception
            Dim message As String = ex.Message + ex.StackTrace
            Throw New Exception("Failed preparing extraction: " + message)
        End Try

        Try
            Dim fastZip As New FastZip
            For j = 0 To filesList.Count - 1
                Dim zipFilePathAndName As String = filesList(j)
                ' An empty filter extracts every entry. The first bad archive stops the
                ' remaining ones.
                fastZip.ExtractZip(zipFilePathAndName, destinationPath, "")
            Next
        Catch ex As Exception
            Dim message As String = ex.Message + ex.StackTrace
            Throw New Exception("PkUnZip threw an exception: " + message)
        End Try
    End Sub

    ''' <summary>
    ''' PkUnzips all zips in a directory and sub directories and renames text files by concatenating the zip file name to the internal txt file name
    ''' </summary>
    ''' <param name="gunzipPath">gunzip program path</param>
    ''' <param name="filesPath">Path where all files to be gzipped reside</param>
    ''' <param name="basePath">Base path</param>
    ''' <remarks></remarks>
    Public Sub PkUnZip(ByVal gunzipPath As String, ByVal filesPath As String, ByVal basePath As String)
        Try
            Dim filePaths() As String
            filePaths = Directory.GetFiles(filesPath)
            Dim pkzip As New FastZip
            For i = 0 To filePaths.Length - 1
                Dim filePath As String = filePaths(i)
                ' filePaths is taken before this loop, so files extracted here are never
                ' themselves extracted. Every listed file must be a zip, or the whole run
                ' fails.
                pkzip.ExtractZip(filePath, filesPath, "")
                'Renaming text files with zip file name concatenation
                Dim txtPaths() As String
                ' Each pass re-scans every .txt in the folder. The test uses the full
                ' upper-cased path, so folder names also match.
                txtPaths = Directory.GetFiles(filesPath, "*.txt")
                For k As Integer = 0 To txtPaths.Length - 1
                    If UCase(txtPaths(k)).Contains("OCHE") Then
                        ' The zip's name after the last "/" has ".zip" replaced by ".txt". For
                        ' example, "in/files/20.zip" gives "Romanche_20.txt". Renaming throws
                        ' if that name already exists.
                        My.Computer.FileSystem.RenameFile(txtPaths(k), "Romanche_" + filePath.Split("/")(filePath.Split("/").Length - 1).Replace(".zip", ".txt"))
                    ElseIf UCase(txtPaths(k)).Contains("SERENNES") Then
                        My.Computer.FileSystem.RenameFile(txtPaths(k), "Baragne_" + filePath.Split("/")(filePath.Split("/").Length - 1).Replace(".zip", ".txt"))
                    End If
                Next
            Next
            ' The clean-up folder is derived from basePath, not filesPath.
            deleteFilesInFolder(basePath + "gz/files/", "*.zip")
        Catch ex As Exception
            Dim message As String = ex.Message + ex.StackTrace
            Throw New Exception("PkUnZip threw an exception: " + message)
        End Try

    End Sub

End Module
