' The licence server's stand-in refuses every request; the status switch is the stand-in's file.
Public Class OnlineTests
    ''' <summary>
    ''' Turns the licence check's finish event into a blocking result and fails if no answer comes
    ''' within 30 seconds.
    ''' </summary>
    Private Shared Function CheckMaxVersion(kdnr As String) As String
        Dim result As New TaskCompletionSource(Of String)
        Dim licence As New GEQonlineLicense(kdnr)
        AddHandler licence.LizenzCheckOnlineMaxVersionFinished, Sub(ByRef sender As Object, ByRef answer As String) result.SetResult(answer)
        licence.CheckMaxVersionAsync(2024.5)
        Assert.True(result.Task.Wait(30000))
        Return result.Task.Result
    End Function

    <Fact>
    Public Sub MaxVersionCheckReportsRefusalAndOffline()
        ' An empty customer number is rejected in the constructor.
        Assert.Throws(Of GEQonlineLicenseException)(Function() New GEQonlineLicense(""))
        Dim hash = GEQonline.ComputeSha256Hash("4711")
        Dim refused = CheckMaxVersion("4711")
        ' Answers start with the status, then the SHA-256 hash of the customer number, separated
        ' by ##.
        Assert.StartsWith($"ERROR##{hash}##", refused)
        Assert.Contains("StatusCode=Forbidden", refused)
        InstallerTests.SetServiceStatus("OFFLINE")
        Try
            ' Offline, the answer carries 200 and an empty last field instead of the refusal.
            Assert.Equal($"OFFLINE##{hash}##200##", CheckMaxVersion("4711"))
        Finally
            InstallerTests.SetServiceStatus("ONLINE")
        End Try
    End Sub

    <Fact>
    Public Async Function UpdateQueryIsRefusedAndNotUpToDateOffline() As Task
        Dim updater As IGEQonlineUpdate = New GEQonlineUpdate("4711")
        ' Both the asynchronous and the synchronous query surface the stub's 403 as the
        ' exception's StatusCode.
        Assert.Equal(HttpStatusCode.Forbidden, (Await Assert.ThrowsAsync(Of GEQonlineException)(Function() updater.IsLORDARIAUpToDateAsync(2024.5))).StatusCode)
        Assert.Equal(HttpStatusCode.Forbidden, Assert.Throws(Of GEQonlineException)(Function() updater.GetLatesUpdateLink(2024.5)).StatusCode)
        InstallerTests.SetServiceStatus("OFFLINE")
        Try
            ' Offline, the update check reports not up to date instead of throwing.
            Assert.False(Await updater.IsLORDARIAUpToDateAsync(2024.5))
        Finally
            InstallerTests.SetServiceStatus("ONLINE")
        End Try
    End Function
End Class
