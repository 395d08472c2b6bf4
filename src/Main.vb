Option Strict On
Imports System.Threading

Friend Module Main


    ''' <summary>
    ''' Application startup point.
    ''' </summary>
    <STAThread>
    Public Sub Main()
        ' The mutex name is fixed for all sessions of this user; IsNewInstance is False when
        ' another process already owns it.
        Dim IsNewInstance As Boolean
        'verhindert doppelstart 
        Using mutex As New Mutex(True, "IxreLin_1234a87d-487f-4f0e-823c-f924d8db17f1", IsNewInstance)
            ' A second instance shows a message and returns; Using only closes its handle, since
            ' it never owned the mutex.
            If Not IsNewInstance Then
                MessageBox.Show(String.Format("{0} bereits gestartet.", Application.ProductName), _
                    Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If
            'event for unhandled UI exceptions (to show message box instead of exiting silently)
            AddHandler Application.ThreadException, AddressOf UIThreadException

            'run application
            Application.EnableVisualStyles()
            ' Must run before any window is created, as must SetUnhandledExceptionMode below, or
            ' they throw InvalidOperationException.
            Application.SetCompatibleTextRenderingDefault(False)

            '' by default all unhandled exceptions from the UI thread are caught here
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)

            '' by default all unhandled exceptions from the background thread should be catched here
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException

            '' log startup parameters
            Logger.LOG("------------------------------------")
            Logger.LOG(String.Format("Start up - {0} v{1}", My.Application.Info.Title, My.Application.Info.Version))
            Logger.LOG(String.Format("Assembly: {0}", System.Reflection.Assembly.GetExecutingAssembly().FullName))
            Logger.LOG(String.Format("Parameters: {0}", String.Join("; ", System.Environment.GetCommandLineArgs().ToList())))
            Logger.LOG("------------------------------------")

            '' run
            Application.Run(New InstallerForm)
            ' Released on the thread that took ownership in the constructor, before the shutdown
            ' lines are logged.
            mutex.ReleaseMutex()
            '' log shutdown
            Logger.LOG("------------------------------------")
            Logger.LOG(String.Format("Shut down - {0} v{1}", My.Application.Info.Title, My.Application.Info.Version))
            Logger.LOG("------------------------------------")
        End Using
    End Sub

    ''' <summary>
    ''' Raised for exceptions not caught on other threads; the process may still terminate after
    ''' this handler returns.
    ''' </summary>
    Private Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Try
            ' If ExceptionObject is not an Exception, CType throws and the Catch below ends the
            ' application.
            Dim exc As Exception = CType(e.ExceptionObject, Exception)
            Dim errorMsg As String = "An application error occurred. Please contact the adminstrator with the following information:" & vbCrLf & vbCrLf

            MessageBox.Show("Unbekannter Fehler aufgetreten (Details siehe LOG): " & exc.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Logger.LOG("Additional info see event log." & vbCrLf & exc.ToString, TraceEventType.Critical)

            '' since we can't prevent the app from terminating, log this to the event log.
            If Not Diagnostics.EventLog.SourceExists(Application.ProductName) Then
                ' Creating an event source needs administrative rights; a failure here lands in
                ' the Catch below.
                Diagnostics.EventLog.CreateEventSource(Application.ProductName, "Application")
            End If

            '' create an EventLog instance and assign its source.
            Using myLog As New Diagnostics.EventLog()
                myLog.Source = Application.ProductName
                myLog.WriteEntry(errorMsg & exc.Message & vbCrLf & "Stack Trace:" & vbCrLf & exc.StackTrace, EventLogEntryType.Error)
            End Using
        Catch
            '' exception in exception: fatal error, tell user bye
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Every UI-thread exception ends the application: the outer Finally always calls
    ''' Application.Exit, even after the message and log succeed.
    ''' </summary>
    Private Sub UIThreadException(ByVal sender As Object, ByVal t As ThreadExceptionEventArgs)
        Try
            MessageBox.Show("Unbekannter Fehler aufgetreten (Details siehe LOG): " & t.Exception.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Logger.LOG(t.Exception.ToString, TraceEventType.Critical)
        Catch

            ' Reached only when showing or logging the first message failed.
            Try
                '' exception in exception: fatal error, tell user bye
                MessageBox.Show("Fatal Windows Forms Error", "Fatal Windows Forms Error", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Error)
            Finally
                '' exit now
                Application.Exit()
            End Try
        Finally
            '' exit now
            Application.Exit()
        End Try
    End Sub
End Module
