<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Run through stubs/run.sh, which serves the vendor's hosts and names its web root in STUB_WWW.
Public Class InstallerTests
    Private Shared ReadOnly SetupUri As New Uri("https://www.installer-vendor.example/setup.exe")
    ''' <summary>
    ''' The file the stub server hands out for SetupUri, used to compare downloads and as the setup
    ''' the installer runs.
    ''' </summary>
    Private Shared ReadOnly StubSetup As String = Path.Combine(Environment.GetEnvironmentVariable("STUB_WWW"), "www.installer-vendor.example", "setup.exe")

    Friend Shared Sub SetServiceStatus(status As String)
        File.WriteAllText(Path.Combine(Environment.GetEnvironmentVariable("STUB_WWW"), "www.vendor.example", "api", "licservicestatus.wri"), status)
    End Sub

    ' Prepare makes the folder as folder & "\setup.exe"; removed without Path.GetDirectoryName,
    ' which gives the parent folder itself when MONO_IOMAP is not set.
    Private Shared Sub RemoveSetupFolder(installer As IxreLin)
        ' The 10 characters of \setup.exe are cut, so C:\tmp\x\setup.exe becomes C:\tmp\x.
        Directory.Delete(installer.DownloadedSetupFilePath.Substring(0, installer.DownloadedSetupFilePath.Length - "\setup.exe".Length), True)
    End Sub

    ' Started as the README starts it, from the build output (CodeBase, not the runner's shadow copy).
    Friend Shared Function StartProgram(arguments As String) As Process
        ' The assembly path is quoted so that spaces survive, and UseShellExecute is off because
        ' standard output can be redirected only that way.
        Return Process.Start(New ProcessStartInfo("mono", $"""{New Uri(GetType(InstallerForm).Assembly.CodeBase).LocalPath}"" {arguments}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
    End Function

    ''' <summary>
    ''' The expected code follows the status file: ONLINE lets the request reach the refusing
    ''' licence stub and its 403, while OFFLINE yields code 0.
    ''' </summary>
    <Theory>
    <InlineData("ONLINE", "Fehlercode 403 (Forbidden)")>
    <InlineData("OFFLINE", "Fehlercode 0 (0)")>
    Public Sub StartedProgramEndsWithTheLicenceServersAnswer(status As String, errorCode As String)
        SetServiceStatus(status)
        Dim output As New Text.StringBuilder()
        Try
            Using app = StartProgram("")
                ' Reads output until end of stream or the licence answer line, so the wait below
                ' ends as soon as that line arrives.
                Dim reading = Task.Run(Sub()
                                           Dim line As String
                                           Do
                                               line = app.StandardOutput.ReadLine()
                                               output.AppendLine(line)
                                           Loop Until line Is Nothing OrElse line.Contains("UI: LORDARIA Online meldet")
                                       End Sub)
                Dim finished = reading.Wait(60000)
                ' Kill runs whether or not the reader finished, and on a timeout the captured
                ' output becomes the failure message.
                app.Kill()
                Assert.True(finished, output.ToString())
            End Using
        Finally
            SetServiceStatus("ONLINE")
        End Try
        ' (?s) lets .* span lines, and the code is escaped because of its parentheses.
        Assert.Matches("(?s)Start up - IxreLin v1\.0\.0\.0.*UI: Vorbereitung \.\.\..*UI: LORDARIA Online meldet: " & Text.RegularExpressions.Regex.Escape(errorCode), output.ToString())
    End Sub

    <Fact>
    Public Async Function ConnectionCheckFailsWhenTheSiteAnswersWithAnError() As Task
        Assert.False(Await SetupDownloadHelper.CheckInternetConnectionAsync("http://licensing.example:8080/api"))
    End Function

    <Fact>
    Public Async Function DownloadBringsTheSetupWithProgress() As Task
        Dim installer As New IxreLin()
        installer.Prepare()
        Try
            ' Without DownloadUri the download is expected to fail before any request is made.
            Await Assert.ThrowsAsync(Of IxreLinException)(Function() installer.DownloadSetupAsync(Nothing, Nothing))
            installer.DownloadUri = SetupUri
            Dim progressed As Boolean
            Dim completed As AsyncCompletedEventArgs = Nothing
            Await installer.DownloadSetupAsync(Sub(s, e) progressed = True, Sub(s, e) completed = e)
            ' Progress and completion are posted to the test's synchronization context, which may run them out of order.
            Assert.True(Threading.SpinWait.SpinUntil(Function() progressed, 5000))
            Assert.Null(completed.Error)
            Assert.False(completed.Cancelled)
            ' The download must match the stub's file byte for byte.
            Assert.Equal(File.ReadAllBytes(StubSetup), File.ReadAllBytes(installer.DownloadedSetupFilePath))
        Finally
            RemoveSetupFolder(installer)
        End Try
    End Function

    <Fact>
    Public Async Function CancellingEndsTheDownloadCancelled() As Task
        Dim target = Path.GetTempFileName()
        Dim completed As AsyncCompletedEventArgs = Nothing
        Try
            Dim download = SetupDownloadHelper.DownloadTaskAsync(SetupUri, target, Nothing, Sub(s, e) completed = e)
            ' Cancelled right after starting, so the task is expected to fault with WebException
            ' and the callback to report Cancelled.
            SetupDownloadHelper.CancelAsyncDownload()
            Await Assert.ThrowsAsync(Of WebException)(Function() download)
            Assert.True(completed.Cancelled)
        Finally
            File.Delete(target)
        End Try
    End Function

    <Fact>
    Public Sub RunningTheSetupReportsStartAndOutcome()
        Dim installer As New IxreLin()
        installer.Prepare()
        Try
            Assert.Throws(Of IxreLinSetupException)(Sub() installer.RunSetupExecutable())
            ' The stub setup sleeps three seconds and exits with SETUP_EXITCODE, which is 0 while
            ' the variable is unset.
            File.Copy(StubSetup, installer.DownloadedSetupFilePath)
            Dim messages As New List(Of String)
            Dim started As Boolean
            AddHandler installer.StatusInfoChanged, Sub(s, e) messages.Add(e.Message)
            AddHandler installer.SetupStarted, Sub(s, e) started = True
            installer.RunSetupExecutable()
            Assert.True(started)
            Assert.Equal("LORDARIA Installation beendet.", messages.Last())
            ' Exit code 5 is expected to map to the permission-denied-or-aborted message.
            Environment.SetEnvironmentVariable("SETUP_EXITCODE", "5")
            Dim failed = Assert.Throws(Of IxreLinSetupException)(Sub() installer.RunSetupExecutable())
            Assert.Equal("Nötige Berechtigung verweigert oder manuell abgebrochen.", failed.Message)
        Finally
            ' Cleared so that later stub runs exit 0 again.
            Environment.SetEnvironmentVariable("SETUP_EXITCODE", Nothing)
            RemoveSetupFolder(installer)
        End Try
    End Sub
End Class
