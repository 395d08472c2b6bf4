Imports System.Globalization

''' <summary>
''' Easy to use logging static class wrapper around System.Diagnostics.Trace
''' </summary>
Public NotInheritable Class Logger

    Protected Sub New()
    End Sub

    ' ' <summary>
    ' 'New Initialize Log Object, setting log levels and listeners
    ' '</summary>
    Public Shared Sub Init()
        'Logfile
        My.Application.Log.DefaultFileLogWriter.AutoFlush = True
        ' Per-user folder under local application data; with the daily schedule a new file is
        ' started each day.
        My.Application.Log.DefaultFileLogWriter.Location = Logging.LogFileLocation.LocalUserApplicationDirectory
        '' log zeitgeschichtet
        My.Application.Log.DefaultFileLogWriter.LogFileCreationSchedule = Logging.LogFileCreationScheduleOption.Daily
    End Sub

    ''' <summary>
    ''' Logs the message with information severity.
    ''' </summary>
    Public Shared Sub LOG(ByVal msg As String)
        Try
            ' Init runs on every call, so the writer settings are applied before each write.
            Init()
            LogToConsole(msg)
            My.Application.Log.WriteEntry(GetTime() & ChrW(9) & msg)
        Catch exception As System.Exception
            If System.Diagnostics.Debugger.IsAttached Then
                ' Logging errors are swallowed unless a debugger is attached, so a failed write
                ' never stops the program in normal runs.
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Logs the message with custom severity.
    ''' </summary>
    Public Shared Sub LOG(ByVal msg As String, ByVal severity As TraceEventType)
        Try
            Init()
            LogToConsole(msg)
            My.Application.Log.WriteEntry(GetTime() & ChrW(9) & msg, severity)
        Catch exception As System.Exception
            If System.Diagnostics.Debugger.IsAttached Then
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Automatically logging exception using exc.StackTrace
    ''' </summary>
    Public Shared Sub LOG(ByVal ex As System.Exception)
        Try
            Init()
            LogToConsole(ex.ToString)
            ' This overload adds its own timestamp, so the text carries two. The exception also
            ' reaches the console twice and the log a second time through WriteException.
            LOG(GetTime() & ChrW(9) & ex.ToString, TraceEventType.Critical)
            My.Application.Log.WriteException(ex)
        Catch exception As System.Exception
            If System.Diagnostics.Debugger.IsAttached Then
                Throw
            End If
        End Try
    End Sub

#Region "Private Methods"
    Private Shared Sub LogToConsole(ByVal msg As String)
        Try
            ' Same format as GetTime; invariant culture keeps the layout independent of the user's
            ' locale.
            Console.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & ChrW(9) & msg)
        Catch
            'if console doesn't exist, do nothing
        End Try
    End Sub

    Private Shared Function GetTime() As String
        Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

#End Region
End Class
