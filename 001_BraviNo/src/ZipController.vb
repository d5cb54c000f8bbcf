' Writes and reads zip archives of dataset files: writing goes through System.IO.Packaging, which
' stores each file as a package part at the archive root, and reading and listing go through
' SharpZipLib's ZipFile. The compress routines delete any existing output first and add parts
' through AddFileToArchive, whose naming rule GetZipWriteStream shares. On the read side, the
' extension filter builds on the entry list, and GetStreamFromVelraroCompressedFile uses it to
' require a single .xbin entry before copying that entry into memory.
Imports System.IO
Imports System.IO.Packaging
Imports ICSharpCode

Public Module ZipController

#Region "COMPRESS FILES"


    ''' <summary>
    ''' Closes the stream it was given once the bytes are read.
    ''' </summary>
    Private Function GetStreamAsByteArray(stream As System.IO.Stream) As Byte()

        Dim streamLength As Integer = Convert.ToInt32(stream.Length)
        Dim fileData As Byte() = New Byte(streamLength) {}

        ' Read the file into a byte array
        stream.Read(fileData, 0, streamLength)
        stream.Close()

        Return fileData
    End Function


    Public Sub CompressRenamedFileToZip(inputFileFullPath As String, nameOfFileInsideZip As String, outputFileFullPath As String)

        ' Deleting first means OpenOrCreate starts a new empty package instead of opening the old
        ' archive.
        If (File.Exists(outputFileFullPath)) Then File.Delete(outputFileFullPath)

        Using zip = System.IO.Packaging.Package.Open(outputFileFullPath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            AddFileToArchive(zip, inputFileFullPath, nameOfFileInsideZip)
            zip.Close()
        End Using

    End Sub

    Public Sub CompressFilesToZip(inputFilePaths() As String, outputFileFullPath As String)

        If (File.Exists(outputFileFullPath)) Then File.Delete(outputFileFullPath)

        Using myZip = System.IO.Packaging.Package.Open(outputFileFullPath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            ' Each file is stored under its bare file name, so two inputs with the same name from
            ' different folders map to the same part, and CreatePart throws on the second.
            For Each fileToAdd As String In inputFilePaths

                Dim f As New FileInfo(fileToAdd)
                AddFileToArchive(myZip, f.FullName, f.Name)
            Next

            myZip.Close()
        End Using

    End Sub


    ''' <summary>
    ''' Creates a part named as AddFileToArchive names it and returns the part's writable stream;
    ''' the caller writes into it before the package is closed.
    ''' </summary>
    Public Function GetZipWriteStream(zip As Package, renamedFileName As String) As Stream

        Dim zipUri As String = renamedFileName.Replace(" ", "_")
        Dim fullPath As String = "/" + Path.GetFileName(zipUri)
        Dim relativeUri As Uri = New Uri(fullPath, UriKind.Relative)
        Dim mimeType As String = System.Net.Mime.MediaTypeNames.Application.Zip
        Dim zipPart As PackagePart = zip.CreatePart(relativeUri, mimeType, CompressionOption.Normal)
        Return zipPart.GetStream()
    End Function

    Private Sub AddFileToArchive(zip As Package, fileToAdd As String, renamedFileName As String)

        ' Spaces become underscores and Path.GetFileName drops any folder, so "data/my file.xbin"
        ' becomes the part "/my_file.xbin".
        Dim zipUri As String = renamedFileName.Replace(" ", "_")
        Dim fullPath As String = "/" + Path.GetFileName(zipUri)
        Dim relativeUri As Uri = New Uri(fullPath, UriKind.Relative)
        Dim mimeType As String = System.Net.Mime.MediaTypeNames.Application.Zip
        Dim zipPart As PackagePart = zip.CreatePart(relativeUri, mimeType, CompressionOption.Normal)

        ' The whole file is read into memory before it is written into the part.
        Dim fileBytes() As Byte = File.ReadAllBytes(fileToAdd)
        zipPart.GetStream.Write(fileBytes, 0, fileBytes.Length)

    End Sub

#End Region

#Region "GET COMPRESSED ZIP CONTENT"

    ''' <summary>
    ''' Returns a MemoryStream, rewound to 0, holding the one .xbin entry; zero or several .xbin
    ''' entries throw with the count and the path.
    ''' </summary>
    Public Function GetStreamFromVelraroCompressedFile(compressedFileFullPath As String, ByRef velraroDataset As DataSet) As Stream

        Dim fileList As List(Of String) = ListCompressedFilesFilteredByExtension(compressedFileFullPath, "xbin")
        If fileList.Count <> 1 Then Throw New Exception(String.Format("Compressed file have an incorrect number of .xbin files ({0}) : '{1}'.", fileList.Count, compressedFileFullPath))

        Dim datasetStream As New MemoryStream
        GetStreamFromCompressedFile(compressedFileFullPath, fileList(0), datasetStream)

        Return datasetStream
    End Function

    ''' <summary>
    ''' Lists file entries only, with names exactly as stored, folder prefixes included.
    ''' </summary>
    Public Function GetFileInternalListFromCompressedFile(inputFileFullPath As String) As List(Of String)

        Dim outputList As New List(Of String)

        Using fs As New FileStream(inputFileFullPath, FileMode.Open, FileAccess.Read)

            Using zf As New ICSharpCode.SharpZipLib.Zip.ZipFile(fs)

                For Each ze As ICSharpCode.SharpZipLib.Zip.ZipEntry In zf
                    If ze.IsDirectory Then
                        'return value if you want, folders as strings....?
                    Else
                        outputList.Add(ze.Name)
                    End If
                Next

            End Using

        End Using

        Return outputList
    End Function
    ''' <summary>
    ''' Copies every entry whose name equals fileToExtract exactly, case included, into
    ''' OutputStream; a name that isn't found leaves the stream unchanged. OutputStream must be
    ''' seekable, since its position is reset to 0 at the end.
    ''' </summary>
    Public Sub GetStreamFromCompressedFile(inputFileFullPath As String, fileToExtract As String, ByRef OutputStream As Stream)

        Using fs As New FileStream(inputFileFullPath, FileMode.Open, FileAccess.Read)

            Using zf As New ICSharpCode.SharpZipLib.Zip.ZipFile(fs)

                For Each ze As ICSharpCode.SharpZipLib.Zip.ZipEntry In zf
                    If ze.IsDirectory Then
                        'handle folders here or return value if you want, folders as strings....?
                    ElseIf ze.Name = fileToExtract Then
                        'process files

                        Using zs As IO.Stream = zf.GetInputStream(ze)

                            Dim buffer As Byte() = New Byte(4095) {}   ' 4K is optimum
                            ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(zs, OutputStream, buffer)

                        End Using


                    End If
                Next

            End Using

        End Using

        OutputStream.Position = 0 'Reset position before return

    End Sub

    Public Function ListCompressedFilesFilteredByExtension(inputFileFullPath As String, fileExtension As String) As List(Of String)

        Dim allFiles As List(Of String) = GetFileInternalListFromCompressedFile(inputFileFullPath)
        ' Runs backwards so RemoveAt doesn't shift entries not yet checked; the test is a
        ' case-insensitive suffix match, so "A.XBIN" passes the filter "xbin".
        For CountAll = allFiles.Count - 1 To 0 Step -1
            If Not LCase(allFiles(CountAll)).EndsWith(LCase(fileExtension)) Then allFiles.RemoveAt(CountAll)
        Next

        Return allFiles
    End Function



#End Region

End Module
