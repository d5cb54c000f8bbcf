Imports CommonTools
Imports CommonTools.GlobalVariables
Imports ICSharpCode.SharpZipLib.Zip

Public Class ExportUtilsTests

    <Fact>
    Public Sub UploadsAFileAndAFolderToTheFtpServer()
        Using root As New TempFolder, src As New TempFolder
            ' Runs an FTP server on loopback with write access, rooted in root, with one user. The
            ' {port} placeholder is filled with the port that server.Port then reports.
            Using server As New LocalServer("pyftpdlib -i 127.0.0.1 -p {port} -w -d " & root.Path & " -u user -P secret")
                File.WriteAllText(src.File("a.csv"), "1;2")
                File.WriteAllText(src.File("b.csv"), "3;4")
                Dim ftp = "ftp://127.0.0.1:" & server.Port
                ExportUtils.uploadFileToFTP(src.File("a.csv"), ftp & "/single.csv", "user", "secret", False, 10000)
                Assert.Equal("1;2", File.ReadAllText(root.File("single.csv")))
                ' Shared fields start afresh in a new application domain, so the folder upload
                ' sees pathSeparator at its starting value whatever this domain has set.
                ' DoCallBack takes no arguments, so the paths travel as domain data.
                Dim fresh = AppDomain.CreateDomain("fresh", Nothing, AppDomain.CurrentDomain.SetupInformation)
                fresh.SetData("upload", {src.Path, ftp})
                fresh.DoCallBack(AddressOf UploadFolderWithTheStartingSeparator)
                AppDomain.Unload(fresh)
                ' Folder upload is expected to put each file at the server root under its own
                ' name.
                Assert.Equal("3;4", File.ReadAllText(root.File("b.csv")))
                ' A wrong password is expected to surface as a WebException rather than a returned
                ' status.
                Assert.Throws(Of Net.WebException)(Sub() ExportUtils.uploadFileToFTP(src.File("a.csv"), ftp & "/x.csv", "user", "wrong", False, 10000))
            End Using
        End Using
    End Sub

    ''' <summary>Runs in a new application domain, where pathSeparator has its starting value.</summary>
    Private Shared Sub UploadFolderWithTheStartingSeparator()
        ' Holds the source folder first, then the server address.
        Dim args = CType(AppDomain.CurrentDomain.GetData("upload"), String())
        ExportUtils.uploadAllFilesToFTP(args(0), args(1), "user", "secret", 10000)
    End Sub

    <Fact>
    Public Sub CopiesDeletesAndClearsFolders()
        Using a As New TempFolder, b As New TempFolder
            File.WriteAllText(a.File("one.txt"), "1")
            File.WriteAllText(a.File("two.zip"), "2")
            ExportUtils.copyFilesFolder2Folder(a.Path, b.Path)
            Assert.Equal("1", File.ReadAllText(b.File("one.txt")))
            ' Only files matching the pattern go, so one.txt stays.
            ExportUtils.deleteFilesInFolder(b.Path, "*.zip")
            Assert.Equal({"one.txt"}, Directory.GetFiles(b.Path).Select(AddressOf Path.GetFileName).ToArray())
            Directory.CreateDirectory(Path.Combine(a.Path, "sub", "deeper"))
            File.WriteAllText(Path.Combine(a.Path, "sub", "deeper", "x.txt"), "x")
            ' a holds two files and a two-level subfolder. Afterwards the folder itself must
            ' remain, with no files or folders left in it.
            ExportUtils.DeleteAllSubFolders(a.Path, False)
            Assert.True(Directory.Exists(a.Path))
            Assert.Empty(Directory.GetFileSystemEntries(a.Path))
        End Using
    End Sub

    <Fact>
    Public Sub ZipsThroughZipExeBesideTheApplication()
        Using dir As New TempFolder
            File.WriteAllText(dir.File("a.txt"), "alpha")
            File.WriteAllText(dir.File("b.txt"), "beta")
            ' The code looks for BaseDirectory & "zip.exe"; the test runner's BaseDirectory lacks the
            ' final separator that a program's has, so the stand-in is placed where that name points.
            Dim expected = AppDomain.CurrentDomain.BaseDirectory & "zip.exe"
            If Not File.Exists(expected) Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "zip.exe"), expected)
            ExportUtils.zipFilesFromDirectory(dir.Path, "all.zip")
            ' Waits up to about 10 s, in 100 ms steps, for the archive to appear. The extra 300 ms
            ' lets the separate zip process finish writing before the archive is opened.
            For i = 1 To 100
                If File.Exists(dir.File("all.zip")) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Threading.Thread.Sleep(300)
            Using z As New ZipFile(dir.File("all.zip"))
                Assert.Equal({"a.txt", "b.txt"}, z.Cast(Of ZipEntry).Select(Function(e) e.Name).OrderBy(Function(n) n).ToArray())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ExtractsTgzGzAndZipArchives()
        Using dir As New TempFolder
            File.WriteAllText(dir.File("data.txt"), "tar content")
            ' -C stores data.txt without its folder, so it extracts directly into out.
            Process.Start("tar", "-czf " & dir.File("pack.tgz") & " -C " & dir.Path & " data.txt").WaitForExit()
            Directory.CreateDirectory(dir.File("out"))
            Assert.Equal("OK", ExportUtils.ExtractTGZ(dir.File("pack.tgz"), dir.File("out")))
            Assert.Equal("tar content", File.ReadAllText(Path.Combine(dir.Path, "out", "data.txt")))
            ' A file that is not an archive gives a message starting "Erreur" instead of an
            ' exception.
            Assert.StartsWith("Erreur", ExportUtils.ExtractTGZ(dir.File("data.txt"), dir.File("out")))

            Directory.CreateDirectory(dir.File("gz"))
            For Each name In {"one", "two"}
                File.WriteAllText(Path.Combine(dir.Path, "gz", name & ".txt"), name)
                ' gzip replaces each name.txt with name.txt.gz.
                Process.Start("gzip", Path.Combine(dir.Path, "gz", name & ".txt")).WaitForExit()
            Next
            ' "/bin/" is the folder of the system gunzip. After this, one.txt is restored and only
            ' two.txt.gz is left.
            ExportUtils.UnZipFile("/bin/", Path.Combine(dir.Path, "gz", "one.txt.gz"))
            Assert.Equal("one", File.ReadAllText(Path.Combine(dir.Path, "gz", "one.txt")))
            ExportUtils.UnZipPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "gunzip-stub") & "/", Path.Combine(dir.Path, "gz"))
            Assert.Equal("two", File.ReadAllText(Path.Combine(dir.Path, "gz", "two.txt")))

            Directory.CreateDirectory(dir.File("zips"))
            Dim fz As New FastZip
            ' Packs data.txt from out, without subfolders and without a filter, into 20.zip. Each
            ' archive in zips is expected to be extracted into unz.
            fz.CreateZip(Path.Combine(dir.Path, "zips", "20.zip"), dir.File("out"), False, "")
            ExportUtils.UnZipFileOrPath("", Path.Combine(dir.Path, "zips"), Path.Combine(dir.Path, "unz"))
            Assert.True(File.Exists(Path.Combine(dir.Path, "unz", "data.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub PkUnZipRenamesTextFilesAfterTheirArchive()
        Using dir As New TempFolder
            Dim files = Path.Combine(dir.Path, "gz", "files")
            Directory.CreateDirectory(files)
            Directory.CreateDirectory(dir.File("src"))
            File.WriteAllText(Path.Combine(dir.Path, "src", "ROCHE.txt"), "flows")
            ' ROCHE.txt is expected back as Romanche_20.txt, with the archive's name 20 appended,
            ' and 20.zip removed.
            Call New FastZip().CreateZip(Path.Combine(files, "20.zip"), dir.File("src"), False, "")
            ExportUtils.PkUnZip("", files, dir.Path & "/")
            Assert.Equal("flows", File.ReadAllText(Path.Combine(files, "Romanche_20.txt")))
            Assert.False(File.Exists(Path.Combine(files, "20.zip")))
        End Using
    End Sub
End Class

Public Class WeblogFunctionsTests

    <Fact>
    Public Sub SendsTheReportToTheSmtpServer()
        Using box As New TempFolder
            ' A mailbox handler stores each received message as a file under mail/new, so Single
            ' demands exactly one message.
            Using server As New LocalServer("aiosmtpd -n -l 127.0.0.1:{port} -c aiosmtpd.handlers.Mailbox " & box.File("mail"))
                WeblogFunctions.SendEmail("disk almost full", {"ops@example.org", "dev@example.org"}, "127.0.0.1", server.Port.ToString())
                Dim mail = File.ReadAllText(Directory.GetFiles(Path.Combine(box.Path, "mail", "new")).Single())
                Assert.Contains("Subject: error report", mail)
                ' Both recipients are expected in one To header, joined by a comma and a space,
                ' under the subject "error report".
                Assert.Contains("To: ops@example.org, dev@example.org", mail)
                Assert.Contains("disk almost full", mail)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MemoryAndAddressOfThisMachine()
        Dim mb = WeblogFunctions.GetMemory()
        ' The figure is in megabytes, hence the range from 1 to 100000.
        Assert.InRange(mb, 1.0F, 100000.0F)
        Assert.True(Net.IPAddress.TryParse(WeblogFunctions.GetIPAdress(), Nothing))
    End Sub
End Class

Public Class XmlAndTextToolsTests

    ''' <summary>
    ''' Public type with public fields; the round trip expects both fields restored.
    ''' </summary>
    Public Class Config
        Public Name As String
        Public Level As Integer
    End Class

    <Fact>
    Public Sub ObjectsGoToXmlAndBack()
        Using dir As New TempFolder
            XmlTools.saveConfigToXML(dir.File("c.xml"), New Config With {.Name = "Sion", .Level = 3})
            Dim o As Object = New Config
            ' o starts as a Config. After the call it must still cast to Config with both fields
            ' read from the file.
            XmlTools.openObjectFromXML(o, dir.File("c.xml"))
            Assert.Equal("Sion", CType(o, Config).Name)
            Assert.Equal(3, CType(o, Config).Level)
        End Using
    End Sub

    <Fact>
    Public Sub SortsElementsByTheirKey()
        Using dir As New TempFolder
            ' Elements are ordered by their name child. The two c elements must keep their
            ' relative order: v = 1 before v = 2.
            File.WriteAllText(dir.File("in.xml"), "<root><st><name>c</name><v>1</v></st><st><name>a</name></st><st><name>b</name></st><st><name>c</name><v>2</v></st></root>")
            XmlTools.sortXml(dir.File("in.xml"), dir.File("out.xml"), "name")
            Dim doc As New Xml.XmlDocument
            doc.Load(dir.File("out.xml"))
            Assert.Equal({"a", "b", "c", "c"}, doc.GetElementsByTagName("name").Cast(Of Xml.XmlNode).Select(Function(n) n.InnerText).ToArray())
            Assert.Equal({"1", "2"}, doc.GetElementsByTagName("v").Cast(Of Xml.XmlNode).Select(Function(n) n.InnerText).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ElementsAttributesAndCharacters()
        Dim doc As New Xml.XmlDocument
        Dim root As Xml.XmlNode = doc.AppendChild(doc.CreateElement("r"))
        Dim e = XmlTools.appendElemAndValue(doc, root, "v", "")
        XmlTools.appendAttributeToNode(doc, e, "unit", "mm")
        ' An empty value is written as "(empty)".
        Assert.Equal("<r><v unit=""mm"">(empty)</v></r>", doc.OuterXml)
        ' U+0001 and U+FFFE are dropped, while the tab is kept.
        Assert.Equal("ab" & vbTab & "c", XmlTools.RemoveIllegalXMLCharacters("a" & ChrW(1) & "b" & vbTab & "c" & ChrW(&HFFFE)))
        Assert.Equal("-", XmlTools.stringToXml(""))
        Assert.Equal("x", XmlTools.stringToXml("x"))
    End Sub

    <Fact>
    Public Sub ListsAreMatchedBySimilarity()
        ' kitten to sitting needs 3 edits over a longest length of 7, so 1 - 3/7 ≈ 0.5714. Two
        ' empty strings give 1 instead of dividing by zero.
        Assert.Equal(1 - 3.0F / 7, TextTools.GetSimilarity("kitten", "sitting"), 5)
        Assert.Equal(1.0F, TextTools.GetSimilarity("", ""))
        ' The second list is passed as Visp, Sion. The reversed result reads Sion, Visp, so the
        ' result follows the first list's order.
        Assert.Equal({"Sion", "Visp"}, TextTools.matchLists(New List(Of String) From {"Visp", "Sion"}, New List(Of String) From {"Sion", "Visp"}.AsEnumerable().Reverse().ToList()).ToArray().Reverse().ToArray())
        ' Duplicates are kept, so both Brig entries come back.
        Assert.Equal({"Brig", "Brig"}, TextTools.unmatchedList(New List(Of String) From {"Brig", "Sion", "Brig"}, New List(Of String) From {"Sion"}).ToArray())
    End Sub

    <Fact>
    Public Sub MarkersEntitiesAndAccents()
        Assert.Equal({"1", "22"}, TextTools.ReadBetweenMarkers("<v>1</v><v>22</v>", "<v>", "</v>").ToArray())
        ' With two marked values the single read returns "-1"; with exactly one it returns that
        ' value.
        Assert.Equal("-1", TextTools.singleReadBetweenMarkers("<v>1</v><v>22</v>", "<v>", "</v>"))
        Assert.Equal("1", TextTools.singleReadBetweenMarkers("a<v>1</v>", "<v>", "</v>"))
        ' Named accent entities are decoded, but &amp; is left as it is.
        Assert.Equal("Été à Genève &amp;", TextTools.replaceHtmlSymbols("&Eacute;t&eacute; &agrave; Gen&egrave;ve &amp;"))
        ' Accents are stripped and the space becomes "_". The slash and apostrophe become "-", and
        ' ß is kept.
        Assert.Equal("Ete_a_Geneve-Sud-ß", TextTools.replaceUnicodeChars("Été à Genève/Sud'ß"))
    End Sub
End Class

Public Class GeoAndSettingsTests

    <Fact>
    Public Sub SwissCoordinatesToWgsAndBack()
        Dim x As Single = 600000, y As Single = 200000
        ' Converts x and y in place. 600000, 200000 give about 7.43863, 46.95108, and converting
        ' back must land within 2 of the start.
        GeoFunction.CH2WGS(x, y)
        Assert.Equal(7.43863F, x, 3)
        Assert.Equal(46.95108F, y, 3)
        GeoFunction.WGS2CH(x, y)
        Assert.InRange(x, 599998.0F, 600002.0F)
        Assert.InRange(y, 199998.0F, 200002.0F)
    End Sub

    <Fact>
    Public Sub RadiationAndSoilModels()
        ' Esol(3) is expected within a unit of 1367 × 1.0334.
        Assert.Equal(1367 * 1.0334F, GeoFunction.Esol(3), 0)
        Assert.Equal(1.0F, GeoFunction.Tauxdiffus_model_1(5, 300))
        ' Below its threshold the first argument gives 1; at 20 the model gives 2.553 × 20^-0.803.
        Assert.Equal(2.553F * CSng(Math.Pow(20, -0.803)), GeoFunction.Tauxdiffus_model_1(20, 300), 4)
        Assert.Equal(4.0F, GeoFunction.Compute_T_sol(85, 0, 10, 8), 4)
        Assert.Equal(CSng(Math.PI / 2), GeoFunction.IncidenceStation(-0.2F), 5)
        ' A negative third argument is expected to give the same result as 0, and a larger
        ' positive one a higher result.
        Assert.Equal(GeoFunction.RadiationDirecteTheorique(500, 172, 0, 15), GeoFunction.RadiationDirecteTheorique(500, 172, -0.3F, 15))
        Assert.True(GeoFunction.RadiationDirecteTheorique(500, 172, 1.2F, 15) > GeoFunction.RadiationDirecteTheorique(500, 172, 0.3F, 15))
    End Sub

    <Fact>
    Public Sub SuspensionCriterionFollowsTheReynoldsClass()
        Dim shield As New GeoFunction.ShieldMES
        ' 0.1 with 0.5 gives no suspension and a ThetaCr of 0.6; 0.25 with 0.5 gives suspension
        ' and a ThetaCr of 0.35.
        shield.EvaluateSuspensionCriteria(0.1F, 0.5F)
        Assert.False(shield.isSuspension)
        Assert.Equal(0.6F, shield.ThetaCr)
        Dim moving As New GeoFunction.ShieldMES
        moving.EvaluateSuspensionCriteria(0.25F, 0.5F)
        Assert.True(moving.isSuspension)
        Assert.Equal(0.35F, moving.ThetaCr)
    End Sub

    <Fact>
    Public Sub SunAnglesAreTheArcsTheirCommentsName()
        ' Converts radians to degrees; every angle below is computed in radians.
        Dim deg = 180 / Math.PI
        Dim lat = CSng(46.951 / deg)
        Dim bern As New Date(2020, 3, 20, 13, 0, 0)
        ' The date is passed both whole and as parts. The resulting day feeds the declination,
        ' right ascension and hour angle for longitude 7.439.
        Dim day = GeoFunction.Calcul_Jour_Julien(bern, 20, 3, 2020, 13, 0, 0)
        Dim dec = GeoFunction.Declinaison(day)
        Dim hour = GeoFunction.HourAngle(bern, day, GeoFunction.Ascension_droite(day), 7.439F, 20, 3, 2020, 13, 0, 0)
        Dim height = GeoFunction.SunHeight(lat, dec, hour)
        Assert.InRange(height * deg, 42.5, 43.5)
        Assert.InRange(GeoFunction.Azimuth(dec, hour, height, lat) * deg, 185, 191)
        Dim june = New Date(2020, 6, 20, 12, 0, 0)
        Assert.InRange(GeoFunction.Declinaison(GeoFunction.Calcul_Jour_Julien(june, 20, 6, 2020, 12, 0, 0)) * deg, 23.4, 23.47)
        Assert.InRange(GeoFunction.Declinaison_Simplified(172) * deg, 23.4, 23.47)
        Assert.InRange(GeoFunction.Declinaison_Simplified(355) * deg, -23.47, -23.4)
        ' With declination 0 and hour angle 0 the height is 90 - 46.951 = 43.049°.
        Assert.InRange(GeoFunction.SunHeight_Simplified(lat, 0, 0) * deg, 43.0, 43.1)
        Assert.InRange(GeoFunction.Azimuth_Simplified(0, CSng(30 / deg), 0) * deg, 29.99, 30.01)
        ' An angle of 30° is expected to give an incidence of 60°, its complement.
        Assert.InRange(GeoFunction.IncidenceAngle(0, 0, 0, CSng(30 / deg)) * deg, 59.99, 60.01)
    End Sub

    <Fact>
    Public Sub SettingsLoggerAndSingleMaths()
        ' Application_Name is taken from the running test assembly.
        Assert.Equal("BraviNoTests", ExecutionVariables.Application_Name)
        Assert.False(ExecutionVariables.MustExportConfigToSQL)
        ExecutionVariables.logger.ErrorText("disk full")
        Assert.Equal("disk full", ExecutionVariables.logger.Errors.Last())
        Assert.Equal(3.1415927F, SingleManager.singlePI)
        ' 10^39 overflows Single, giving +Infinity; ACOS(2) is outside its domain, giving NaN.
        Assert.True(Single.IsPositiveInfinity(SingleManager.singlePower(10, 39)))
        Assert.True(Single.IsNaN(SingleManager.singleACOS(2)))
        Assert.Equal(2.0F, SingleManager.singleLog10(100))
    End Sub
End Class
