' Downloads a setup program through an IxreLin instance when the form is first shown, runs it, and
' reports progress and failures in a status label, an error label with icon, and a progress bar.
' Load wires the installer's error, status and setup-started events to UI handlers. Shown then
' runs the steps in a fixed order, passing two download delegates that feed progress and
' completion back to the form. Each failure type gets its own German message. A finally block
' restores the window, hides the bar and removes the download folder.
Imports System.ComponentModel
Imports System.Net
Imports System.Threading

Public Class InstallerForm
    Private Sub InstallerForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Text = My.Application.Info.Title & "  v" & My.Application.Info.Version.ToString

        AddHandler _installer.ErrorOccured, AddressOf IxreLin_ErrorOccured
        AddHandler _installer.StatusInfoChanged, AddressOf IxreLin_StatusInfoChanged
        AddHandler _installer.SetupStarted, AddressOf IxreLin_SetupStarted

    End Sub

#Region "EventHandlers"
    ''' <summary>
    ''' Delegates are built once so the same instances are handed to DownloadSetupAsync.
    ''' </summary>
    Dim _progressChangedHandler As DownloadProgressChangedEventHandler = New DownloadProgressChangedEventHandler(AddressOf Download_ProgressChangedEventHandler)
    Dim _downloadCompletedHandler As AsyncCompletedEventHandler = New AsyncCompletedEventHandler(AddressOf Download_AsyncCompletedEventHandler)
    Private _progressBarUpdateFailed As Boolean

    Private Sub Download_ProgressChangedEventHandler(sender As Object, e As DownloadProgressChangedEventArgs)
        ' Once an update has thrown, the flag stays set and every later progress event is ignored,
        ' leaving the bar in marquee mode.
        If Not _progressBarUpdateFailed Then
            Try
                ' Converts bytes to whole megabytes, e.g. 52,428,800 / 1024 / 1024 = 50.
                Dim mb As Long = Math.Round(e.TotalBytesToReceive / 1024 / 1024)
                ' True suppresses logging, since progress events arrive many times per download.
                Me.ShowStatusInfo($"{GlobalVars.TXT_INSTALLFILE} wird heruntergeladen ... {mb} MB @ {Math.Round(SetupDownloadHelper.DownloadSpeed, 1)} MB/s", True)
                Me.ProgressBarMain.Value = e.ProgressPercentage
                Me.ProgressBarMain.Style = ProgressBarStyle.Continuous
            Catch ex As Exception
                _progressBarUpdateFailed = True
                Me.ShowStatusInfo($"{GlobalVars.TXT_INSTALLFILE} wird heruntergeladen ...", True)
                Me.ProgressBarMain.MarqueeAnimationSpeed = 50
                Me.ProgressBarMain.Style = ProgressBarStyle.Marquee
            End Try
            Me.ProgressBarMain.Show()
        End If

    End Sub

    Private Sub Download_AsyncCompletedEventHandler(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        ' Cancellation is checked before the error, so a cancelled download never reports failure.
        If e.Cancelled Then
            Me.ShowStatusInfo("Download abgebrochen.")
        ElseIf Not IsNothing(e.Error) Then
            Me.ShowStatusInfo("Download fehlgeschlagen.")
        Else
            Me.ShowStatusInfo("Download abgeschlossen.")
        End If
        Me.ProgressBarMain.Hide()
    End Sub

#End Region

    Private Sub InstallerForm_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' If TWebClient is Nothing the null-conditional yields Nothing, the condition is not met,
        ' and the form closes normally.
        If SetupDownloadHelper.TWebClient?.IsBusy Then
            SetupDownloadHelper.CancelAsyncDownload()
            Thread.Sleep(100)
            ' Cancels this close and asks again, so the handler runs once more and lets the form
            ' close only when the client is no longer busy.
            e.Cancel = True
            LOG("Form closed by user.")
            Me.Close()
        End If
    End Sub

#Region "wizard control"
    Private Sub ShowError(errMessage As String)
        Me.lError.Text = errMessage
        Me.pbError.Visible = True
        Me.lError.Visible = True
        LOG("UI: " & errMessage, TraceEventType.Error)
    End Sub

    Private Sub ShowStatusInfo(txt As String)
        ShowStatusInfo(txt, False)
    End Sub

    ''' <summary>
    ''' The overload without a flag always logs; pass True to update the label only.
    ''' </summary>
    Private Sub ShowStatusInfo(txt As String, noLogging As Boolean)
        Me.lInfo.Text = txt
        If Not noLogging Then
            LOG("UI: " & txt, TraceEventType.Information)
        End If
    End Sub

    Private _error As Boolean = False

#End Region

#Region "IxreLin"
    Private _installer As New IxreLin

    Private Sub IxreLin_ErrorOccured(sender As Object, e As IxreLinEventArgs)
        Me.ShowError(e.Message)
    End Sub

    Private Sub IxreLin_StatusInfoChanged(sender As Object, e As IxreLinEventArgs)
        Me.ShowStatusInfo(e.Message, e.PreventLogging)
    End Sub

    Private Sub IxreLin_SetupStarted(sender As Object, e As IxreLinEventArgs)
        ' Minimized while the launched setup runs; the finally block in DownloadAndRunSetup sets
        ' it back to Normal.
        Me.WindowState = FormWindowState.Minimized
        LOG("Setup successfully started and Installer window now minimized.", TraceEventType.Information)
    End Sub

    ''' <summary>
    ''' Async Sub event handler; DownloadAndRunSetup catches every exception itself, so nothing
    ''' escapes here.
    ''' </summary>
    Private Async Sub InstallerForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Await Me.DownloadAndRunSetup
    End Sub

    Private Async Function DownloadAndRunSetup() As Task
        ' Each step is awaited before the next starts, and Close runs only if the setup executable
        ' was started without an exception.
        Try
            Me._installer.Prepare()
            Await Me._installer.CheckInternetAsync
            Await Me._installer.SetDownloadUriAsync()
            Await Me._installer.DownloadSetupAsync(Me._progressChangedHandler, Me._downloadCompletedHandler)
            Me._installer.RunSetupExecutable()
            Me.Close()
        Catch setupex As IxreLinSetupException
            Me.ShowStatusInfo($"{GlobalVars.TXT_GEQINSTALL} nicht erfolgreich.{vbCrLf}Bitte {My.Application.Info.Title} neu starten oder Mail an office@vendor.example senden.")
            LOG(setupex)
            Me.ShowError("Setup Fehler - " & setupex.Message)
        Catch geqex As IxreLinException
            Me.ShowStatusInfo(GlobalVars.TXT_DOWNLOADFAILED)
            LOG(geqex)
            Me.ShowError("Fehler: " & geqex.Message)
        Catch webex As WebException
            Me.ShowStatusInfo(GlobalVars.TXT_DOWNLOADFAILED)
            LOG(webex)
            Me.ShowError("Netzwerkfehler - " & webex.Message)
        Catch onlineEx As GEQonlineException
            Me.ShowStatusInfo(GlobalVars.TXT_DOWNLOADFAILED)
            LOG(onlineEx)
            ' Shows the status code both as a number and by its enum name.
            Me.ShowError($"LORDARIA Online meldet: Fehlercode {CInt(onlineEx.StatusCode)} ({onlineEx.StatusCode})")
        Catch ex As Exception
            Me.ShowStatusInfo("Vorgang abgebrochen.")
            LOG(ex)
            Me.ShowError("Fehler: " & ex.Message)
        Finally
            ' Cleanup has its own Try, so failures here are only logged and do not mask the
            ' earlier outcome.
            Try
                WindowState = FormWindowState.Normal
                Me.ProgressBarMain.Hide()
                ' Deletes the whole folder containing the downloaded file, recursively, but only
                ' if the file exists.
                If IO.File.Exists(Me._installer.DownloadedSetupFilePath) Then
                    IO.Directory.Delete(IO.Path.GetDirectoryName(Me._installer.DownloadedSetupFilePath), True)
                End If
            Catch ex As Exception
                LOG(ex)
            End Try
        End Try
    End Function


#End Region

End Class
