Imports BraviNo

Public Class VelraroTests

    <Fact>
    Public Sub LegacyVelraroIsReadAndConvertedToADatedXml()
        Using dir As New TempFolder
            Dim db = New Engine().NewDataBase(dir.File("old.velraro"))
            db.Groups.Add(New Groupe("OBS", "hydro", GroupeCategoryEnum.Real))
            db.Groups.Find("OBS").DataSets.Add(OneStationDataSet("Run 1", 1, 2))
            ' saveVELRARO writes the legacy binary catalogue that Open must convert.
            db.saveVELRARO(dir.File("old.velraro"), False)
            Dim opened As DataBase
            Using New DialogAnswerer("OK")
                opened = New Engine().Open(dir.File("old.velraro"))
            End Using
            ' Opening the legacy file produces a new XML catalogue named after it with a
            ' twelve-digit suffix, and the original .velraro stays on disk.
            Assert.Matches("old_\d{12}\.xml$", opened.FileName)
            Assert.True(File.Exists(opened.FileName))
            Assert.True(File.Exists(dir.File("old.velraro")))
            Assert.Equal(New Single() {1, 2}, opened.FindSensor("OBS;Run 1;Sion;Temperature").Values)
        End Using
    End Sub

    <Fact>
    Public Sub UpperCaseVelraroKeepsItsBinaryFile()
        Using dir As New TempFolder
            Dim db = New Engine().NewDataBase(dir.File("old.velraro"))
            db.Groups.Add(New Groupe("OBS", "hydro", GroupeCategoryEnum.Real))
            db.saveVELRARO(dir.File("old.velraro"), False)
            File.Move(dir.File("old.velraro"), dir.File("UP.VELRARO"))
            ' The bytes are taken before opening so the test can later show the binary file was
            ' never rewritten.
            Dim binary = File.ReadAllBytes(dir.File("UP.VELRARO"))
            Dim opened As DataBase
            Using New DialogAnswerer("OK")
                opened = New Engine().Open(dir.File("UP.VELRARO"))
            End Using
            Assert.Matches("UP_\d{12}\.xml$", opened.FileName)
            ' Saving to the upper-case .VELRARO path writes UP.xml beside it and leaves the binary
            ' untouched, so the extension match ignores case.
            opened.FileName = dir.File("UP.VELRARO")
            opened.Save()
            Assert.True(File.Exists(dir.File("UP.xml")))
            Assert.Equal(binary, File.ReadAllBytes(dir.File("UP.VELRARO")))
        End Using
    End Sub

    <Fact>
    Public Sub Version1001CatalogueHasNoGroupOrDatasetKeys()
        Using dir As New TempFolder
            Using bw As New BinaryWriter(File.Create(dir.File("v1.velraro")))
                ' The header is three strings and a binary date, then the version Single.
                ' FileVersion in ZipScriptsTests reads the version from this same position.
                bw.Write("guid") : bw.Write("pc") : bw.Write("user") : bw.Write(Now.ToBinary)
                bw.Write(1.001F) : bw.Write("old") : bw.Write(Now.ToBinary)
                ' Layout after the header: a group count; then for each group its name, category
                ' text, category number and dataset count; then for each dataset its name, three
                ' dates and binary file name.
                bw.Write(2)
                For Each name In {"OBS", "SIM"}
                    bw.Write(name) : bw.Write("hydro") : bw.Write(CInt(GroupeCategoryEnum.Real))
                    bw.Write(1)
                    bw.Write("Run " & name) : bw.Write(Now.ToBinary) : bw.Write(Now.ToBinary) : bw.Write(Now.ToBinary)
                    bw.Write("Run " & name & ".single")
                Next
            End Using
            Dim opened As DataBase
            Using New DialogAnswerer("OK")
                opened = New Engine().Open(dir.File("v1.velraro"))
            End Using
            ' Version 1.001 has no group or dataset keys, yet both datasets are still found by
            ' their names.
            Assert.Equal("Run OBS.single", opened.FindDataSet("OBS;Run OBS").FileName)
            Assert.Equal("Run SIM.single", opened.FindDataSet("SIM;Run SIM").FileName)
        End Using
    End Sub

    <Fact>
    Public Sub TimerReloadsWhenAnotherInstanceSavedTheCatalogue()
        Using dir As New TempFolder
            Dim mine = New Engine().NewDataBase(dir.File("db.velraro"))
            mine.UpdateDelay = 0.2
            Dim changes As New List(Of String)
            AddHandler mine.ChangesOnServer, Sub(user, computer, modified) changes.Add(user)
            ' With no outside change, pumping past the update delay raises no event.
            Pump(500)
            Assert.Empty(changes)
            Dim other = New Engine().NewDataBase(dir.File("db.velraro"))
            ' A second instance opening the same catalogue and closing it counts as another
            ' instance saving it.
            other.Close()
            Using New DialogAnswerer("OK")
                Pump(1500)
            End Using
            ' The change is reported once, with the current user's name.
            Assert.Equal({My.User.Name}, changes.ToArray())
            Assert.Equal("Edition sur le Serveur", mine.Events.First().Text)
            ' After the reload the database points at an XML catalogue.
            Assert.EndsWith(".xml", mine.FileName)
        End Using
    End Sub
End Class

Public Class RecoverTests

    <Fact>
    Public Sub RecoverReportsEachReadableDatasetFileOfTheFixedFolder()
        ' The working directory is process-wide, so the Finally block restores it for later tests.
        Dim previous = Environment.CurrentDirectory
        Using dir As New TempFolder
            Try
                Environment.CurrentDirectory = dir.Path
                ' Here the fixed Windows paths are relative names: files open through the
                ' backslash-mapped path (x:/BD_XML), while the folder is listed by its literal name.
                Dim folder = Directory.CreateDirectory(Path.Combine(dir.Path, "x:", "BD_XML")).FullName
                Directory.CreateDirectory(Path.Combine(dir.Path, "X:"))
                ' The link is made with the ln command, so this test needs a host that has it.
                Process.Start("ln", "-s " & folder & " " & dir.Path & "/x:\\BD_XML").WaitForExit()
                OneStationDataSet("A", 1).WriteBinaryFile(Path.Combine(folder, "a.single"))
                OneStationDataSet("B", 1, 2).WriteBinaryFile(Path.Combine(folder, "b.single"))
                Dim leps = OneStationDataSet("C", 1)
                leps.Stations(0).Name = "LEPS|1"
                leps.WriteBinaryFile(Path.Combine(folder, "c.single"))
                ' Three files are written, yet the report below holds only two lines.
                Call New DataBase().RecoverFromBinaryFiles()
                ' Report lines are tab-separated: column 0 is True or False, column 2 is the file
                ' name and column 4 is the station list ending in ";".
                Dim lines = File.ReadAllLines("X:\BDXML_RECOVER.txt").OrderBy(Function(l) l.Split(vbTab)(2)).ToArray()
                Assert.Equal(2, lines.Length)
                Assert.Equal({"a.single", "Sion;"}, {lines(0).Split(vbTab)(2), lines(0).Split(vbTab)(4)})
                Assert.Equal({"True", "False"}, lines.Select(Function(l) l.Split(vbTab)(0)).OrderByDescending(Function(f) f).ToArray())
            Finally
                Environment.CurrentDirectory = previous
            End Try
        End Using
    End Sub
End Class
