Imports System.Net
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Public Class GEQonline

#Region "Const. and attributes"


    Public Shared ReadOnly Property SEP As String = "##"

#End Region

#Region "private Helpers RunSync"
    'auch besucht: https://www.tutorialspoint.com/vb.net/vb.net_multithreading.htm
    Private Shared ReadOnly _taskFactory As TaskFactory = New TaskFactory(CancellationToken.None, TaskCreationOptions.None, TaskContinuationOptions.None, TaskScheduler.[Default])

    ''' <summary>
    ''' Runs the async delegate on the default scheduler's thread pool, so its continuations do not
    ''' need the caller's synchronization context, which GetResult blocks. Unwrap turns the Task(Of
    ''' Task(Of TResult)) from StartNew into the inner task. GetAwaiter().GetResult() rethrows the
    ''' original exception rather than an AggregateException.
    ''' </summary>
    Public Shared Function RunSync(Of TResult)(func As Func(Of Task(Of TResult))) As TResult
        Return _taskFactory.StartNew(func).Unwrap.GetAwaiter().GetResult()
    End Function

    ''' <summary>
    ''' Same blocking pattern as the generic overload, for delegates that return no value.
    ''' Exceptions from the delegate surface directly at the caller.
    ''' </summary>
    Public Shared Sub RunSync(func As Func(Of Task))
        _taskFactory.StartNew(func).Unwrap.GetAwaiter().GetResult()
    End Sub

#End Region

#Region "response builder mit erzeugung statuscode's"

    ''' <summary>
    ''' The status code always goes third, after the client hash, whatever its position in the
    ''' parameter list. For example ("OK", "abc", "hi", "200") gives "OK##abc##200##hi".
    ''' </summary>
    Public Shared Function BuildResponse(status As String, clientHash As String, message As String, statuscode As String) As String
        Return String.Format("{0}{1}{2}{3}{4}{5}{6}", status, SEP, clientHash, SEP, statuscode, SEP, message)
    End Function

    ''' <summary>
    ''' Same layout as the three-field overload, with both messages appended after the status code
    ''' in order.
    ''' </summary>
    Public Shared Function BuildResponse(status As String, clientHash As String, message1 As String, message2 As String, statuscode As String) As String
        Return String.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}", status, SEP, clientHash, SEP, statuscode, SEP, message1, SEP, message2)
    End Function

    ''' <summary>
    ''' Gives six SEP-joined fields: status, hash, status code, then the three messages.
    ''' </summary>
    Public Shared Function BuildResponse(status As String, clientHash As String, message1 As String, message2 As String, message3 As String, statuscode As String) As String
        Return String.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}{9}{10}", status, SEP, clientHash, SEP, statuscode, SEP, message1, SEP, message2, SEP, message3)
    End Function

#End Region

    ''' <summary>
    ''' data sind hier die Winzip und(oder) tpw's
    ''' </summary>
    ''' <param name="rawdata"></param>
    ''' <returns></returns>
    Public Shared Function ComputeSha256Hash(rawData As String) As String
        ' Create a SHA256    
        Using sha256Hash As SHA256 = SHA256.Create()
            ' ComputeHash - returns byte array  
            Dim bytes As Byte() = sha256Hash.ComputeHash(Encoding.UTF8.GetBytes(rawData))
            ' Convert byte array to a string   
            Dim builder As New StringBuilder()
            ' Each of the 32 hash bytes becomes two uppercase hex digits, so the result is always
            ' 64 characters. The input is encoded as UTF-8 before hashing.
            For i As Integer = 0 To bytes.Length - 1
                builder.Append(bytes(i).ToString("X2"))
            Next
            Return builder.ToString()
        End Using
    End Function



    ''' <summary>
    ''' bestimmt ob auf geqonline_test oder geqonline abgefragt wird
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetROOTPATH() As String
        ' MyProgWri is checked before GEQtoGO, so if both are set the first endpoint wins. Only
        ' the port differs between the three roots.
        If GlobalVars.MyProgWri Then
            Return "http://licensing.example:8078/api"
        ElseIf GlobalVars.GEQtoGO Then
            Return "http://licensing.example:8079/api"
        Else
            Return "http://licensing.example:8080/api"
        End If
    End Function

    ''' <summary>
    ''' geqonline json decodieren oder reverse JsonStringToAPI_LORDARIA
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="json"></param>
    ''' <returns></returns>
    Public Shared Function JsonStringToAPI_LORDARIA(Of T As {Class, New})(json As String) As T
        ' The fixed date pattern has no time-zone part, so timestamps are parsed in that exact
        ' form. T must be a class with a parameterless constructor.
        Return JsonHelper.JsonDeserialize(Of T)(json, "yyyy-MM-dd'T'HH:mm:ss")
    End Function

    ''' <summary>
    ''' holt den String vom Server
    ''' </summary>
    ''' <param name="ClientHash">LORDARIA_INTERN</param>
    ''' <param name="sourceURI">Uri.ToString()</param>
    ''' <returns></returns>
    Public Shared Async Function GetWebAsync(ClientHash As String, sourceURI As Uri) As Task(Of String)

        ' A new HttpClient is created and disposed on every call.
        Using client As New HttpClient()

            Dim response As HttpResponseMessage = Await client.GetAsync(sourceURI)
            Dim responseBody As String

            Dim statusCode = response.StatusCode
            ' Only a 2xx status returns the body. Any other status raises a GEQonlineException
            ' that carries the reason phrase and status code. Network-level HttpRequestException
            ' is not caught here and reaches the caller.
            If response.IsSuccessStatusCode Then
                responseBody = Await response.Content.ReadAsStringAsync()
                Return responseBody
            Else
                Throw New GEQonlineException(ClientHash, response.ReasonPhrase, statusCode)
            End If

        End Using
    End Function

    ''' <summary>
    ''' auth client aktivieren / deaktivieren
    ''' </summary>
    ''' <param name="ClientHash"></param>
    ''' <param name="ROOTPATH"></param>
    ''' <returns></returns>
    Public Shared Async Function AuthAsync(ClientHash As String, ROOTPATH As String) As Task(Of Boolean)
        Try
            ' The response body is discarded, so success means only that GetWebAsync did not
            ' throw.
            Await GetWebAsync(ClientHash, New Uri(String.Format("{0}/auth/{1}", ROOTPATH, ClientHash)))
            Return True
        Catch httpre As HttpRequestException
            ' Only HttpRequestException is wrapped as a license exception. A GEQonlineException
            ' from a non-success status passes through unchanged.
            Throw New GEQonlineLicenseException(ClientHash, "GET request - Auth failed", httpre)
        End Try
    End Function

    Public Shared Async Function IsServiceOnline() As Task(Of Boolean)
        Try
            Using client As New HttpClient()
                Dim response As HttpResponseMessage = Await client.GetAsync("http://www.vendor.example/api/licservicestatus.wri")
                If response.IsSuccessStatusCode Then
                    Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                    ' The body is compared whole after ToUpper, so "offline" counts as offline. A
                    ' body with extra whitespace or text counts as online.
                    Return (responseBody.ToUpper() <> "OFFLINE")
                Else
                    ' A non-success status from the status endpoint is treated as online. Only the
                    ' explicit OFFLINE body reports the service as down.
                    Return True
                End If
            End Using
        Catch ex As Exception
            ' Every failure, including network errors, is rethrown wrapped with the original as
            ' inner exception.
            Throw New GEQonlineException("GET request - service online failed", ex)
        End Try
    End Function

End Class

<Serializable>
Public Class GEQonlineException
    Inherits Exception
    Public ReadOnly Property KdnrHash As String
    Public ReadOnly Property StatusCode As HttpStatusCode
    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
    Public Sub New(kdnrhashvalue As String, message As String)
        MyBase.New(message)
        KdnrHash = kdnrhashvalue
    End Sub
    Public Sub New(kdnrhashvalue As String, message As String, innerException As Exception)
        MyBase.New(message, innerException)
        KdnrHash = kdnrhashvalue
    End Sub
    Public Sub New(kdnrhashvalue As String, message As String, statusCode As HttpStatusCode)
        MyBase.New(message)
        KdnrHash = kdnrhashvalue
        Me.StatusCode = statusCode
    End Sub
    Public Overrides ReadOnly Property Message As String
        Get
            ' StatusCode stays 0 unless the status-code constructor was used, so only that path
            ' appends the details. For example, a 404 gives "Not Found, StatusCode=NotFound,
            ' KdnrHash='abc'", because the enum is formatted by name.
            If CInt(StatusCode) > 0 Then
                Return MyBase.Message & String.Format(", StatusCode={0}, KdnrHash='{1}'", StatusCode, KdnrHash)
            Else
                Return MyBase.Message
            End If
        End Get
    End Property
End Class
