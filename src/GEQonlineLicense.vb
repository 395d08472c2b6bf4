' Checks an installed version against a maximum held by a server and reports the outcome through
' an event. The constructor hashes the client number once, and that hash and the root URL are
' shared by every request. CheckMaxVersionAsync drives the work: it tests service availability,
' authenticates, reads the maximum through GetMaxVersionAsync and, when the local version is
' higher, posts it with PostCustversAsync. It then raises the finished event with a response
' string, and exceptions caught inside the check become ERROR responses.
Imports System.Net.Http
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Json

Public Class GEQonlineLicense

    Public Delegate Sub LizenzCheckOnlineMaxVersionFinishedEventHandler(ByRef sender As Object, ByRef result As String)
    ''' <summary>
    ''' Raised at the end of every CheckMaxVersionAsync call and carries the response string built
    ''' by GEQonline.BuildResponse.
    ''' </summary>
    Public Event LizenzCheckOnlineMaxVersionFinished As LizenzCheckOnlineMaxVersionFinishedEventHandler

    ''' <summary>
    ''' Result of GEQonline.ComputeSha256Hash on the client number; request URLs and responses use
    ''' it, not the raw number.
    ''' </summary>
    Private ReadOnly ClientHash As String
    Private ReadOnly ROOTPATH As String

    Public Sub New(ByVal kdnr As String, ByVal customRootpath As String)
        If String.IsNullOrEmpty(kdnr) Then
            Throw New GEQonlineLicenseException("empty", "client number empty")
        End If

        Try
            ROOTPATH = customRootpath
            ClientHash = GEQonline.ComputeSha256Hash(kdnr)
        Catch ex As Exception
            ' Wraps any failure from the helper calls so that callers only see
            ' GEQonlineLicenseException.
            Throw New GEQonlineLicenseException("", "Unkonwn error creating GEQonlineLicense (custom rootpath)", ex)
        End Try
    End Sub

    Public Sub New(ByVal kdnr As String)
        If String.IsNullOrEmpty(kdnr) Then
            Throw New GEQonlineLicenseException("empty", "client number empty")
        End If

        Try
            ' Takes the root path from GEQonline.GetROOTPATH, where the other constructor takes it
            ' from the caller.
            ROOTPATH = GEQonline.GetROOTPATH()
            ClientHash = GEQonline.ComputeSha256Hash(kdnr)
        Catch ex As Exception
            Throw New GEQonlineLicenseException("", "Unkonwn error creating GEQonlineLicense", ex)
        End Try
    End Sub


    ''' <summary>
    ''' checks the current version and sends back version ot the server, and raises LizenzCheckOnlineMaxVersionFinished when finished
    ''' </summary>
    ''' <param name="version">current version in format rr.rr.vvv.bbb</param>
    ''' <remarks>
    ''' 1) return code 200 & "NOT_OK" => user needs to upgrade version
    ''' </remarks>
    Public Async Sub CheckMaxVersionAsync(ByVal version As Double)

        ' Each branch assigns result, and Exit Try skips the remaining steps so the event below
        ' fires with it.
        Dim result As String

        Try

            ' do we have internet connectivity
            If Not Await GEQonline.IsServiceOnline Then
                ' Being offline returns status 200, not an error, so a listener can tell missing
                ' connectivity apart from a failed check.
                result = GEQonline.BuildResponse("OFFLINE", ClientHash, "", "200")
                Exit Try
            End If

            'get auth key
            If Not Await GEQonline.AuthAsync(ClientHash, ROOTPATH) Then
                result = GEQonline.BuildResponse("ERROR", ClientHash, "auth failed", "300")
                Exit Try
            End If

            Dim maxVersion = Await GetMaxVersionAsync()

            ' The small tolerance absorbs floating-point error from the division in
            ' GetMaxVersionAsync; for example, with maxVersion 1.2345 and version 1.23451,
            ' 1.234599 >= 1.23451, so the result is OK.
            If (maxVersion + 0.000099) >= version Then
                result = GEQonline.BuildResponse("OK", ClientHash, $"maxvers={maxVersion}", "200")
                Exit Try
            End If

            'not there yet, update version in DB
            Await PostCustversAsync(ClientHash, version)

            ' Reached only when version is above the maximum plus tolerance; the Boolean returned
            ' by the post does not change this result.
            result = GEQonline.BuildResponse("NOT_OK", ClientHash, $"maxvers={maxVersion}", "200")
            Exit Try

        Catch ex As AggregateException
            ' Reports the inner exception's message when there is one, since it usually names the
            ' real cause.
            If Not IsNothing(ex.InnerException) Then
                result = GEQonline.BuildResponse("ERROR", ClientHash, ex.InnerException.Message, "300")
                Exit Try
            End If

            result = GEQonline.BuildResponse("ERROR", ClientHash, ex.Message, "300")
        Catch ex As GEQonlineLicenseException
            result = GEQonline.BuildResponse("ERROR", ClientHash, ex.Message, CStr(CInt(ex.StatusCode)))
        Catch ex As Exception
            result = GEQonline.BuildResponse("ERROR", ClientHash, $"Unkonwn error check max version: {ex.Message}", "300")
        End Try

        RaiseEvent LizenzCheckOnlineMaxVersionFinished(Me, result)
    End Sub

    ''' <summary>
    ''' posts the current version to the server
    ''' </summary>
    ''' <param name="clientHash">clienthas of the currently logged in user</param>
    ''' <param name="version">the current version in format rr.rrr.vvv.bbb</param>
    ''' <returns></returns>
    Private Async Function PostCustversAsync(ByVal clientHash As String, ByVal version As Double) As Task(Of Boolean)
        Try
            Dim client = New HttpClient()

            ' Multiplies by 1,000,000 before converting to text, while GetMaxVersionAsync divides
            ' the server value by 10,000.
            Dim version8 As String = CStr(version * 1000000)

            ' Builds the JSON body by hand with a single lordariaCustVers string field.
            Dim httpContent As StringContent =
                    New StringContent("{""lordariaCustVers"": """ & version8 & """ }",
                        Encoding.UTF8, "application/json")

            Dim myTask = Await client.PostAsync(New Uri($"{ROOTPATH}/lordaria/custvers/{clientHash}"), httpContent)

            If myTask.IsSuccessStatusCode Then
                Return True
            End If

            Return False

        Catch ex As Exception
            ' Every failure, not only HTTP errors, is rethrown as GEQonlineLicenseException tagged
            ' with the client hash.
            Throw New GEQonlineLicenseException(clientHash, "POST request - custvers failed", ex)
        End Try

    End Function

    ''' <summary>
    ''' get max version from server
    ''' </summary>
    ''' <returns></returns>
    Private Async Function GetMaxVersionAsync() As Task(Of Double)

        Try
            Dim myTask = Await GEQonline.GetWebAsync(ClientHash, New Uri($"{ROOTPATH}/lordaria/{ClientHash}"))

            Dim api As API_GEQLICENCE = GEQonline.JsonStringToAPI_LORDARIA(Of API_GEQLICENCE)(myTask)
            ' With lockLevel above zero, the server's integer is scaled down, so 12345 becomes
            ' 1.2345. Otherwise 2099.9999 is returned, and almost any version then passes the
            ' comparison.
            If (api.lockLevel > 0) Then
                Return Double.Parse(CStr(api.lordariaMaxVers)) / 10000
            End If

            Return 2099.9999

        Catch ex As Net.Http.HttpRequestException
            ' Only HTTP errors are wrapped here; parsing errors reach the general catch in
            ' CheckMaxVersionAsync.
            Throw New GEQonlineLicenseException(ClientHash, "GET request - loading version number failed", ex)
        End Try

    End Function

End Class

''' <summary>
''' Adds no state and only forwards its arguments to the matching GEQonlineException constructors.
''' </summary>
<Serializable>
Public Class GEQonlineLicenseException : Inherits GEQonlineException
    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Sub New(ByVal kdnrhashvalue As String, message As String)
        MyBase.New(kdnrhashvalue, message)
    End Sub

    Public Sub New(ByVal kdnrhashvalue As String, message As String, innerException As Exception)
        MyBase.New(kdnrhashvalue, message, innerException)
    End Sub

    Public Sub New(ByVal kdnrhashvalue As String, message As String, statusCode As System.Net.HttpStatusCode)
        MyBase.New(kdnrhashvalue, message, statusCode)
    End Sub

End Class

''' <summary>
''' Shape of the server's JSON reply; this class reads only lordariaMaxVers and lockLevel.
''' </summary>
<DataContract()>
Friend Class API_GEQLICENCE

    <DataMember()>
    Friend kdnrHash As String
    <DataMember()>
    Friend lordariaMaxVers As Integer
    <DataMember()>
    Friend serviceExpiration As String
    <DataMember()>
    Friend lockLevel As Integer

End Class
