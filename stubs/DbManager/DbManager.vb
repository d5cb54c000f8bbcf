' Stand-in for DbManager.exe, the host program that exports a dataset to the results server
' (not rebuilt here). It appends its command line to logfile.txt beside itself and exits 0.
Module DbManager
    Function Main() As Integer
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        IO.File.AppendAllText(IO.Path.Combine(folder, "logfile.txt"), Environment.CommandLine & Environment.NewLine)
        Return 0
    End Function
End Module
