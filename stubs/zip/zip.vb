' Stand-in for zip.exe ("zip archive pattern..."), the Windows program that ExportUtils starts.
' It expands the file patterns in the working folder, as no shell does it here, and hands the
' work on to the system's zip command, returning its exit code.
Module Zip
    Function Main(ByVal args() As String) As Integer
        Dim files As New List(Of String)
        For Each pattern As String In args.Skip(1)
            Dim found = IO.Directory.GetFiles(Environment.CurrentDirectory, pattern).Select(Function(f) IO.Path.GetFileName(f)).Where(Function(f) f <> IO.Path.GetFileName(args(0)))
            files.AddRange(found)
        Next
        Dim info As New Diagnostics.ProcessStartInfo("zip", "-q " & Quote(args(0)) & " " & String.Join(" ", files.Select(AddressOf Quote))) With {.UseShellExecute = False}
        Using p = Diagnostics.Process.Start(info)
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Private Function Quote(ByVal s As String) As String
        Return """" & s & """"
    End Function
End Module
