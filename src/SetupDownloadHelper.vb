Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Timers
Imports System.Windows.Forms

''' <summary>
''' All state is shared, so only one download can run at a time. A second call to DownloadTaskAsync
''' replaces the client, handlers and start time of the first.
''' </summary>
Public NotInheritable Class SetupDownloadHelper

    ' Using one shared WebClient
    Private Shared _TWebClient As TimeoutWebClient
    Public Shared ReadOnly Property TWebClient As TimeoutWebClient
        Get
            Return _TWebClient
        End Get
    End Property

    ''' <summary>
    ''' The caller's handlers are kept so that CleandUp can remove exactly the delegates that were
    ''' added.
    ''' </summary>
    Private Shared _ProgressChangedHandler As DownloadProgressChangedEventHandler
    Public Shared Property ProgressChangedHandler() As DownloadProgressChangedEventHandler
        Get
            Return _ProgressChangedHandler
        End Get
        Set
            _ProgressChangedHandler = Value
        End Set
    End Property

    Private Shared _DownloadCompletedHandler As AsyncCompletedEventHandler
    Public Shared Property DownloadCompletedHandler() As AsyncCompletedEventHandler
        Get
            Return _DownloadCompletedHandler
        End Get
        Set
            _DownloadCompletedHandler = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the average speed since the download started, not the current rate.
    ''' </summary>
    Private Shared _DownloadSpeed As Double
    Public Shared ReadOnly Property DownloadSpeed As Double
        Get
            Return _DownloadSpeed
        End Get
    End Property

#Region "Logic to avoid getting stuck for too long"

    ''' <summary>
    ''' Used both as the inactivity timeout for the watchdog timer and passed to each
    ''' TimeoutWebClient.
    ''' </summary>
    Private Const TIMEOUTMS As Integer = 15000

    Private Shared _downloadStartUpTime As DateTime
    Private Shared _TimerAsync As System.Timers.Timer

    Private Shared _TimoutOccured As Boolean

    ''' <summary>
    ''' Runs on a thread-pool thread. The flag is set before cancelling so that the WebException
    ''' catch in DownloadTaskAsync can tell a timeout from other cancellations.
    ''' </summary>
    Private Shared Sub TimerAsync_Elapsed(sender As Object, e As ElapsedEventArgs)
        'Send CancelAsync on slower networks after ElapsedEventArgs
        _TimoutOccured = True
        CancelAsyncDownload()
    End Sub

    Private Shared Sub StartTimeoutTimer()
        ' The timer is not restarted here, so it fires once per inactivity period.
        ' CalculateDownloadSpeed restarts it on each progress event.
        _TimerAsync = New Timers.Timer With {.Interval = TIMEOUTMS}
        AddHandler _TimerAsync.Elapsed, AddressOf TimerAsync_Elapsed
        _TimerAsync.Start()
    End Sub

    Private Shared Sub CleandUp()
        'CleanUp
        Try
            If Not IsNothing(_TimerAsync) Then
                RemoveHandler _TimerAsync.Elapsed, AddressOf TimerAsync_Elapsed
                _TimerAsync.Stop()
                _TimerAsync.Dispose()
            End If
        Catch ex As Exception
            Logger.LOG(ex)
        End Try
        Try
            If Not IsNothing(_TWebClient) Then
                ' Handlers are removed before the next download creates a new client, so the UI
                ' callbacks stay attached only during one download.
                RemoveHandler _TWebClient.DownloadProgressChanged, _ProgressChangedHandler
                RemoveHandler _TWebClient.DownloadProgressChanged, AddressOf CalculateDownloadSpeed
                RemoveHandler _TWebClient.DownloadFileCompleted, _DownloadCompletedHandler
            End If
        Catch ex As Exception
            Logger.LOG(ex)
        End Try
        _TimerAsync = Nothing
        _downloadStartUpTime = Nothing
        '_TimoutOccured just for Info and not unset here (keep for hints until the next download)
    End Sub

    Public Shared Sub CancelAsyncDownload()
        ' Requires a client created by DownloadTaskAsync; before the first download _TWebClient is
        ' Nothing.
        _TWebClient.CancelAsync()
    End Sub

#End Region

    ''' <summary>
    ''' Calc. Download speed in MB/Sec
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Shared Sub CalculateDownloadSpeed(sender As Object, e As DownloadProgressChangedEventArgs)
        Try
            'Reset the Timer (not TimoutOccured)
            _TimerAsync.Stop()
            Dim dif = Now - _downloadStartUpTime
            ' 1 MB = 1024 * 1024 B
            _DownloadSpeed = e.BytesReceived / 1024 / 1024 / dif.TotalMilliseconds * 1000
            _TimerAsync.Start()
        Catch ex As Exception
            Logger.LOG(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Setup downloaded
    ''' </summary>
    ''' <param name="downloadURL"></param>
    ''' <param name="destinationFilePath"></param>
    ''' <param name="progressChangedHandler"></param>
    ''' <param name="downloadCompletedHandler"></param>
    ''' <returns></returns>
    Public Shared Async Function DownloadTaskAsync(downloadURL As Uri, destinationFilePath As String, progressChangedHandler As DownloadProgressChangedEventHandler, downloadCompletedHandler As AsyncCompletedEventHandler) As Task
        _TWebClient = New TimeoutWebClient(TIMEOUTMS)
        _TimoutOccured = False
        _downloadStartUpTime = Now
        _ProgressChangedHandler = progressChangedHandler
        _DownloadCompletedHandler = downloadCompletedHandler
        'Subscribe progress changed Event to UI
        AddHandler _TWebClient.DownloadProgressChanged, _ProgressChangedHandler

        'Subscribe the handler for calc. download speed
        AddHandler _TWebClient.DownloadProgressChanged, AddressOf CalculateDownloadSpeed

        'Subscribe completed Event to UI
        AddHandler _TWebClient.DownloadFileCompleted, _DownloadCompletedHandler
        Try
            ' The watchdog starts just before the request, so a server that never responds is also
            ' cancelled after TIMEOUTMS.
            StartTimeoutTimer()
            ' DownloadFileCompleted is also raised for the task-based call, so the caller's
            ' completion handler runs as well as the await.
            Await _TWebClient.DownloadFileTaskAsync(downloadURL, destinationFilePath)
            'https://github.com/dotnet/docs/issues/20904
            'Der Download ist bereits erfolgt
        Catch ex As WebException
            ' A cancel triggered by the timer is reported as a TimeoutException. Any other
            ' WebException, including a manual CancelAsyncDownload, is rethrown unchanged.
            If _TimoutOccured Then
                Throw New TimeoutException("Netzwerkproblem - Download abgebrochen.", ex)
            Else
                Throw
            End If
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and failure, so the timer is always disposed and the handlers are
            ' always removed.
            CleandUp()
        End Try
    End Function

    ''' <summary>
    ''' With NotInheritable, no instance can be created outside the class; all members are Shared.
    ''' </summary>
    Protected Sub New()
    End Sub

    Public Shared Async Function CheckInternetConnectionAsync(checkurl As String) As Task(Of Boolean)
        Dim _InternetOK As Boolean = False
        Dim _StreamTaskTimeout As Task(Of Stream)

        'Track Progress bar: https://docs.microsoft.com/en-us/dotnet/visual-basic/developing-apps/programming/computer-resources/how-to-track-download-progress
        'Cancel Event
        'Copy-Paste from Stackoverflow: https://stackoverflow.com/questions/32520524/webclient-opentaskasync-reading-cancellation-logic
        Dim webClient As TimeoutWebClient
        Try
            webClient = New TimeoutWebClient(TIMEOUTMS)
            Using webClient
                Try
                    _StreamTaskTimeout = webClient.OpenReadTaskAsync(checkurl)
                    'Timeout after 5 seconds
                    Dim completedTask As Task = Await Task.WhenAny(_StreamTaskTimeout, Task.Delay(5000))
                    If Not _StreamTaskTimeout Is completedTask Then
                        webClient.CancelAsync()
                        Throw New WebException($"{checkurl} nicht verfügbar (timeout).", WebExceptionStatus.Timeout)
                    End If
                    ' Opening and disposing the stream is the whole test; no content is read.
                    Using _Stream As Stream = _StreamTaskTimeout.Result
                        _InternetOK = True
                    End Using
                Catch
                    Throw
                End Try
            End Using
        Catch ex As Exception
            ' Any failure, including the timeout thrown above, is logged and reported as False
            ' rather than thrown.
            _InternetOK = False
            Logger.LOG(ex)
        End Try
        Return _InternetOK
    End Function
End Class
