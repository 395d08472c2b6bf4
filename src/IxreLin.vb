Imports System.IO
Imports System.Net
Imports System.ComponentModel

Public Class IxreLin
    ''' <summary>
    ''' Set only by Prepare, and empty until then; DownloadSetupAsync checks this before
    ''' downloading.
    ''' </summary>
    Private _DownloadedSetupFilePath As String
    Public ReadOnly Property DownloadedSetupFilePath As String
        Get
            Return _DownloadedSetupFilePath
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing unless set directly or by SetDownloadUriAsync finding a newer update.
    ''' DownloadSetupAsync refuses to run while it is Nothing.
    ''' </summary>
    Private _DownloadUri As Uri
    Public Property DownloadUri As Uri
        Get
            Return _DownloadUri
        End Get
        Set(value As Uri)
            _DownloadUri = value
        End Set
    End Property

    Private _GEQdatenpfad As String
    Public ReadOnly Property GEQdatenpfad As String
        Get
            Return _GEQdatenpfad
        End Get

    End Property

    Public Event StatusInfoChanged As StatusInfoChangedEventHandler
    Public Event ErrorOccured As ErrorOccuredEventHandler
    Public Event SetupStarted As SetupStartedEventHandler

    ''' <summary>
    ''' Host probed by CheckInternetAsync and named in its failure message.
    ''' </summary>
    Const GEQURL As String = "https://www.installer-vendor.example"

    ''' <summary>
    ''' Call before DownloadSetupAsync. GetTempFileName creates an empty file with a unique name.
    ''' Deleting it and creating a directory at the same path reserves a fresh folder, so the setup
    ''' path is that folder plus "\setup.exe", and that file does not exist yet.
    ''' </summary>
    Public Sub Prepare()
        'create temp folder for setup.exe
        Dim tempFile As String = Path.GetTempFileName()
        File.Delete(tempFile)
        _DownloadedSetupFilePath = (Directory.CreateDirectory(tempFile)).FullName + "\setup.exe"
    End Sub

    Public Sub RunSetupExecutable()
        ' Guards against running before a completed download. The inner FileNotFoundException
        ' carries the expected path.
        If Not File.Exists(Me.DownloadedSetupFilePath) Then
            Throw New IxreLinSetupException(
                "Das Update konnte nicht gestartet werden (Datei nicht gefunden).",
                New FileNotFoundException("setup.exe missing", Me.DownloadedSetupFilePath))
        End If

        ' start setup.exe process
        Dim attempts As Integer 'counter to define different setup.exe messages
        Dim stat As String 'status messages
        Dim installbeginning As Boolean 'when installation proper starts
        RaiseEvent StatusInfoChanged(Me, New IxreLinEventArgs($"LORDARIA Installation wird gestartet...{vbNewLine}Meldung ""Zulassen, dass diese App Änderungen vornimmt"" mit ""Ja"" beantworten."))
        Using setupProcess As Process = Process.Start(Me.DownloadedSetupFilePath)
            ' Each pass waits up to 500 ms, so the loop ends as soon as the process exits.
            ' Otherwise it ticks about twice a second, counting ticks in attempts.
            Do Until setupProcess.WaitForExit(500)
                If setupProcess.HasExited Then
                    Exit Do 'use exit code later
                Else
                    setupProcess.Refresh()
                    ' The first tick (attempts 0) shows nothing, leaving the permission-prompt
                    ' message raised above in place.
                    If attempts < 1 Then
                        'process startup not yet finished
                    Else
                        'progress messages
                        stat = "."
                        ' Cycles the dot count from 1 to 5: attempts 1 gives ".", 2 gives "..", 5
                        ' gives "....." and 6 wraps back to ".".
                        For i = 1 To ((attempts - 1) Mod 5)
                            stat = stat + "."
                        Next
                        ' Passes True for PreventLogging, so handlers can tell these repeated
                        ' progress lines from one-off status messages.
                        RaiseEvent StatusInfoChanged(Me, New IxreLinEventArgs($"LORDARIA Installation läuft " + stat, True))
                        ' Raised once, on the third tick (attempts 2), about a second after start.
                        ' The flag keeps later ticks from raising it again.
                        If Not installbeginning And attempts >= 2 Then
                            RaiseEvent SetupStarted(Me, New IxreLinEventArgs("", True))
                            installbeginning = True
                        End If
                    End If
                End If
                attempts = attempts + 1
            Loop
            ' Read after the loop, once the process has exited. A nonzero code is logged with the
            ' exit time and thrown as a setup exception, which callers can also catch as
            ' IxreLinException.
            If setupProcess.ExitCode <> 0 Then
                Logger.LOG($"{Me.DownloadedSetupFilePath} exited {setupProcess.ExitTime} with exit code {setupProcess.ExitCode}", TraceEventType.Error)
                Throw New IxreLinSetupException("Nötige Berechtigung verweigert oder manuell abgebrochen.")
            End If
            Logger.LOG($"{Me.DownloadedSetupFilePath} exited {setupProcess.ExitTime}", TraceEventType.Information)
            RaiseEvent StatusInfoChanged(Me, New IxreLinEventArgs($"LORDARIA Installation beendet."))
        End Using
    End Sub

    Public Sub New()
    End Sub

    Public Delegate Sub StatusInfoChangedEventHandler(ByVal sender As Object, ByVal e As IxreLinEventArgs)
    Public Delegate Sub SetupStartedEventHandler(ByVal sender As Object, ByVal e As IxreLinEventArgs)
    Public Delegate Sub ErrorOccuredEventHandler(ByVal sender As Object, ByVal e As IxreLinEventArgs)

    Public Async Function CheckInternetAsync() As Task
        ' Raised before the probe, so the user sees a status while the check is awaited.
        RaiseEvent StatusInfoChanged(Me, New IxreLinEventArgs("Vorbereitung ..."))
        ' A failed probe surfaces as a WebException rather than a return value, so callers must
        ' catch it.
        If Not Await SetupDownloadHelper.CheckInternetConnectionAsync(GEQURL) Then
            Throw New WebException($"Verbindung zu {GEQURL} fehlgeschlagen.")
        End If
    End Function

    Public Async Function DownloadSetupAsync(progressChangedHandler As DownloadProgressChangedEventHandler, downloadCompletedHandler As AsyncCompletedEventHandler) As Task
        ' Both checks fail fast. The URI comes from SetDownloadUriAsync and the path from Prepare,
        ' so those must run first.
        If IsNothing(Me.DownloadUri) Then Throw New IxreLinException($"Kein gültiges Update für diese LORDARIA Installation gefunden.")
        If String.IsNullOrEmpty(_DownloadedSetupFilePath) Then Throw New ArgumentNullException("DownloadedSetupFilePath", "Prepare failed.")
        ' The progress and completion handlers go straight to the helper, and the file is written
        ' to the path Prepare reserved.
        Await SetupDownloadHelper.DownloadTaskAsync(Me.DownloadUri, Me.DownloadedSetupFilePath, progressChangedHandler, downloadCompletedHandler)
    End Function

    Public Async Function SetDownloadUriAsync() As Task
        ' Uses the customer number and current version held in GlobalVars.
        Await SetDownloadUriAsync(GlobalVars.MyKdnr, GlobalVars.MyCurrentGEQversion)
    End Function
    Public Async Function SetDownloadUriAsync(kdnr As String, currentGEQversion As Double) As Task
        Dim lordariaUpdater As New GEQonlineUpdate(kdnr)
        ' The URI is assigned only when the installed version is not current. Otherwise
        ' DownloadUri keeps its previous value; if that is Nothing, a later DownloadSetupAsync
        ' throws the "no valid update" exception.
        If Not Await lordariaUpdater.IsLORDARIAUpToDateAsync(currentGEQversion) Then Me.DownloadUri = New Uri(lordariaUpdater.GetLatesUpdateLink(currentGEQversion))
    End Function

End Class

''' <summary>
''' Carries the text for all three events. PreventLogging stays False when the one-argument
''' constructor is used.
''' </summary>
Public Class IxreLinEventArgs
    Inherits EventArgs

    Private _Message As String
    Public Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value
        End Set
    End Property

    Private _PreventLogging As Boolean
    Public Property PreventLogging() As Boolean
        Get
            Return _PreventLogging
        End Get
        Set(ByVal value As Boolean)
            _PreventLogging = value
        End Set
    End Property

    Public Sub New(ByVal message As String)
        Me.Message = message
    End Sub

    Public Sub New(ByVal message As String, ByVal preventLogging As Boolean)
        Me.Message = message
        Me.PreventLogging = preventLogging
    End Sub
End Class

''' <summary>
''' Thrown by RunSetupExecutable for a missing file or a nonzero exit code. It derives from
''' IxreLinException, so one catch covers both.
''' </summary>
Public Class IxreLinSetupException
    Inherits IxreLinException
    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

' Same as System.Exception but a separate type to prevent catching unrelated Exceptions by accident
Public Class IxreLinException
    Inherits Exception
    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    ''' <summary>
    ''' Serialization constructor that forwards to the one on Exception.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
