' Stand-in for the Windows gunzip program that ExportUtils.UnZipPath starts from the folder its
' caller names ("-f *.gz"). A Windows program expands such a pattern itself; here the stand-in
' expands it in the working folder and hands the work on to the system's gunzip.
Module Gunzip
    Function Main(ByVal args() As String) As Integer
        Dim expanded = args.SelectMany(Function(a) If(a.Contains("*") OrElse a.Contains("?"),
            IO.Directory.GetFiles(Environment.CurrentDirectory, a).Select(Function(f) IO.Path.GetFileName(f)), {a}))
        Dim info As New Diagnostics.ProcessStartInfo("gunzip", String.Join(" ", expanded.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}
        Using p = Diagnostics.Process.Start(info)
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function
End Module
