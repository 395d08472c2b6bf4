''' <summary>
''' Checks the values the program derives from the registry, licence files and the file system,
''' along with its logging and JSON helpers. The licence test writes registry values under HKCU
''' Software\LORDARIA and XOR-encoded licence files into two temporary folders, then reads the
''' globals after each change. Its Finally removes those values and folders so later runs start from
''' the defaults. The logging test drives the real program through InstallerTests.StartProgram.
''' </summary>
Public Class DataTests
    ' geqlic.geql is the XML XOR-ed byte by byte with the repeating key "cipher_pwd".
    Private Shared Sub WriteLicence(folder As String, xml As String)
        Dim key = Text.Encoding.UTF8.GetBytes("cipher_pwd")
        Dim bytes = Text.Encoding.UTF8.GetBytes(xml)
        For i = 0 To bytes.Length - 1
            ' The key repeats every 10 bytes, so byte 12 is XOR-ed with key byte 2, and XOR-ing
            ' again with the same key restores the XML.
            bytes(i) = bytes(i) Xor key(i Mod key.Length)
        Next
        File.WriteAllBytes(Path.Combine(folder, "geqlic.geql"), bytes)
    End Sub

    <Fact>
    Public Sub CustomerNumberAndVersionComeFromLicenceFileAndRegistry()
        Dim datenpfad = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim lizenzpfad = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Using pfad = Registry.CurrentUser.CreateSubKey("Software\LORDARIA\pfad"), version = Registry.CurrentUser.CreateSubKey("Software\LORDARIA\version")
            Try
                pfad.SetValue("lizenzpfad", lizenzpfad)
                ' With lizenzpfad pointing at a folder that holds no licence, the expected
                ' customer number and version are the fixed fallbacks.
                Assert.Equal("1111111111", GlobalVars.MyKdnr)
                Assert.Equal(2011.111111, GlobalVars.MyCurrentGEQversion)
                pfad.SetValue("datenpfad", datenpfad)
                WriteLicence(datenpfad, "<GEQLIC><data><kdnr>4711</kdnr></data></GEQLIC>")
                Assert.Equal("4711", GlobalVars.MyKdnr)
                ' Once both folders hold a licence, the test expects the one in lizenzpfad to win
                ' over datenpfad.
                WriteLicence(lizenzpfad, "<GEQLIC><data><kdnr>815</kdnr></data></GEQLIC>")
                Assert.Equal("815", GlobalVars.MyKdnr)
                WriteLicence(lizenzpfad, "<GEQLIC><data></data></GEQLIC>")
                ' A licence without a kdnr element is expected to raise IxreLinException rather
                ' than fall back.
                Assert.Throws(Of IxreLinException)(Function() GlobalVars.MyKdnr)

                ' Stored as text in the current culture's number format, such as 2024.5 or 2024,5.
                version.SetValue("aktversion", (2024.5).ToString())
                pfad.SetValue("aktpfad", datenpfad)
                ' The registry values alone leave the fallback version; the test expects a change
                ' only once a heizl.exe exists in the aktpfad folder.
                Assert.Equal(2011.111111, GlobalVars.MyCurrentGEQversion)
                File.WriteAllText(Path.Combine(datenpfad, "heizl.exe"), "")
                Assert.Equal(2024.5, GlobalVars.MyCurrentGEQversion)
            Finally
                For Each name In {"lizenzpfad", "datenpfad", "aktpfad"}
                    pfad.DeleteValue(name, False)
                Next
                version.DeleteValue("aktversion", False)
                Directory.Delete(datenpfad, True)
                Directory.Delete(lizenzpfad, True)
            End Try
        End Using
    End Sub

    ' Through the program itself, whose Main logs its parameters: under Mono, My.Application.Log is
    ' one per thread and only the thread that opened the file first can write to it, while the test
    ' runner's threads vary.
    <Fact>
    Public Sub LogWritesTheLineToTheLogFile()
        Dim marker = Guid.NewGuid().ToString()
        Using app = InstallerTests.StartProgram(marker)
            Try
                ' Scans every log file under the application-data folder until one holds "; "
                ' followed by the marker, giving up after 30 seconds.
                Assert.True(Threading.SpinWait.SpinUntil(
                    Function() Directory.GetFiles(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "*.log", SearchOption.AllDirectories).Any(
                        Function(log)
                            ' Opened with FileShare.ReadWrite because the running program may
                            ' still hold the log open for writing.
                            Using reader As New StreamReader(New FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                                Return reader.ReadToEnd().Contains("; " & marker)
                            End Using
                        End Function), 30000))
            Finally
                ' Killed in Finally so the program does not outlive the test, whether or not the
                ' line appeared.
                app.Kill()
            End Try
        End Using
    End Sub

    <DataContract>
    Public Class UpdateLink
        <DataMember> Public link As String
        <DataMember> Public released As DateTime
    End Class

    <Fact>
    Public Sub JsonRoundTripsADataContractAndReadsTheServiceDates()
        Dim json = JsonHelper.JsonSerialize(New UpdateLink With {.link = "https://www.installer-vendor.example/setup.exe", .released = New DateTime(2024, 1, 2)})
        Assert.Equal("https://www.installer-vendor.example/setup.exe", JsonHelper.JsonDeserialize(Of UpdateLink)(json).link)
        ' The service reader is expected to accept a date without zone or fraction and keep its
        ' time of day.
        Dim read = GEQonline.JsonStringToAPI_LORDARIA(Of UpdateLink)("{""link"":""x"",""released"":""2024-01-02T03:04:05""}")
        Assert.Equal(New DateTime(2024, 1, 2, 3, 4, 5), read.released)
    End Sub
End Class
