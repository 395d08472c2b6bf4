' Checks with an online service whether a newer program version exists for a client, either
' returning the download link or reporting whether the installed version is current. The
' constructors hash the client number and fix the service root path, and both public methods then
' run the same sequence: check the service is reachable, authenticate with the hash and root path,
' then POST a JSON request. GetLatestUpdate packs the server reply into one separator-joined
' string, which the callers either split or test for the no-update marker. Failures surface as
' GEQonlineUpdateException or GEQonlineException.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text

''' <summary>
''' Contract for update checks, taking the current version as a Double that is flattened to digits
''' before sending.
''' </summary>
Public Interface IGEQonlineUpdate

    ''' <summary>
    ''' check if newer version of LORDARIA is available and return the update link delivered by the service.
    ''' </summary>
    Function GetLatesUpdateLink(PMcurrentGEQversion As Double) As String

    ''' <summary>
    ''' check if LORDARIA is up to date or a newer version of LORDARIA is available.
    ''' </summary>
    ''' <returns>true, if LORDARIA is up to date.</returns>
    Function IsLORDARIAUpToDateAsync(PMcurrentGEQversion As Double) As Task(Of Boolean)

End Interface


Public Class GEQonlineUpdate
    Implements IGEQonlineUpdate

    ''' <summary>
    ''' Marks a result string as "no newer update", produced for both HTTP 403 and 404 replies.
    ''' </summary>
    Private Const NOUPDATE As String = "NONEWUPDATE"

    ''' <summary>
    ''' Separator exposed read-only through SEP; the string building and splitting below use
    ''' GEQonline.SEP instead.
    ''' </summary>
    Private Shared _SEP As String = "##"

    Public Shared ReadOnly Property SEP As String
        Get
            Return _SEP
        End Get
    End Property

    ''' <summary>
    ''' SHA-256 hash of the client number. It is sent in the request body and URL path and tags
    ''' every exception raised here.
    ''' </summary>
    Private ReadOnly _clientHash As String

    ''' <summary>
    ''' Base URL for the update POST, also handed to AuthAsync.
    ''' </summary>
    Private ReadOnly ROOTPATH As String

    Public Sub New(kdnr As String, customRootpath As String)
        ' An empty or null client number is rejected before any hashing or network work.
        If String.IsNullOrEmpty(kdnr) Then Throw New GEQonlineUpdateException("empty", "client number empty")

        Try
            Me.ROOTPATH = customRootpath
            _clientHash = GEQonline.ComputeSha256Hash(kdnr)
        Catch ex As Exception
            Throw New GEQonlineLicenseException("", "Unkonwn error creating GEQupdate (custom rootpath)", ex)
        End Try
    End Sub

    Public Sub New(kdnr As String)
        If String.IsNullOrEmpty(kdnr) Then Throw New GEQonlineUpdateException("empty", "client number empty")

        Try
            Me.ROOTPATH = GEQonline.GetROOTPATH()
            _clientHash = GEQonline.ComputeSha256Hash(kdnr)
        Catch ex As Exception
            Throw New GEQonlineUpdateException("", "Unkonwn error creating GEQupdate", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Blocking variant: each async step runs through GEQonline.RunSync, and a service that is down
    ''' raises an exception rather than returning a value.
    ''' </summary>
    Public Function GetLatesUpdateLink(PMcurrentGEQversion As Double) As String Implements IGEQonlineUpdate.GetLatesUpdateLink
        Try
            If Not GEQonline.RunSync(Function() GEQonline.IsServiceOnline()) Then Throw New GEQonlineException(_clientHash, "LORDARIA-Online service down.")

            If GEQonline.RunSync(Function() GEQonline.AuthAsync(_clientHash, ROOTPATH)) Then

                Dim updatelink = GEQonline.RunSync(Function() Me.GetLatestUpdate(PMcurrentGEQversion))
                Logger.LOG(updatelink)
                ' A no-update result has the layout marker, status, link, version, so index 2 is
                ' the link, e.g. NONEWUPDATE S 404 S link S 7 gives link. A success has the layout
                ' link, version, so index 0 is the link.
                If updatelink.Contains(NOUPDATE) Then
                    Return updatelink.Split({GEQonline.SEP}, StringSplitOptions.RemoveEmptyEntries)(2)
                Else
                    Return updatelink.Split({GEQonline.SEP}, StringSplitOptions.RemoveEmptyEntries)(0)
                End If

            Else
                Throw New GEQonlineException(_clientHash, "Authentifizierung fehlgeschlagen (mögliche Ursache: LORDARIA nicht korrekt lizensiert/freigeschalten)")
            End If

        Catch ae As AggregateException
            ' RunSync can wrap failures in an AggregateException, so the inner exception is
            ' rethrown to give callers the original type.
            If Not IsNothing(ae.InnerException) Then Throw ae.InnerException Else Throw
        Catch geqonlineUpdateEx As GEQonlineUpdateException
            Throw
        Catch geqonlineEx As GEQonlineException
            Throw
        Catch ex As Exception
            Throw New GEQonlineUpdateException(_clientHash, String.Format("Unkonwn error {0}", "GetLatesUpdateLink"), ex)
        End Try
    End Function


    Private Function GetJSONstringFrom_API_GEQUPDATE_REQUEST(PMcurrentGEQversion As Double) As String
        Dim obj = New API_GEQUPDATE_REQUEST()
        obj.kdnrHash = _clientHash
        ' Decimal points and commas are stripped so the result does not depend on culture, e.g.
        ' 2.15 or "2,15" both become "215".
        obj.lordariaVersFull = PMcurrentGEQversion.ToString.Replace(".", "").Replace(",", "")
        ' Any storage mode other than the project type is reported as "sammel".
        obj.lordariaStore = If(GlobalVars.MyAblage = GlobalVars.AblageTypen.AblageTypProjekt, "projekt", "sammel")

        ' Serializes with the DataContract attributes, so the field names of API_GEQUPDATE_REQUEST
        ' become the JSON keys.
        Dim serializer As New DataContractJsonSerializer(GetType(API_GEQUPDATE_REQUEST))
        Dim ms As New MemoryStream()
        serializer.WriteObject(ms, obj)
        Dim jsonUtf8 As Byte() = ms.ToArray()
        ms.Close()
        Return Encoding.UTF8.GetString(jsonUtf8, 0, jsonUtf8.Length)
    End Function

    Public Async Function IsLORDARIAUpToDateAsync(PMcurrentGEQversion As Double) As Task(Of Boolean) Implements IGEQonlineUpdate.IsLORDARIAUpToDateAsync
        Try
            ' Unlike the blocking variant, an offline service yields False instead of an
            ' exception.
            If Not Await GEQonline.IsServiceOnline() Then Return False

            If Await GEQonline.AuthAsync(_clientHash, ROOTPATH) Then
                Dim updatelink = Await GetLatestUpdate(PMcurrentGEQversion)
                ' A 403 reply also carries the marker, so it returns True here just like 404.
                If updatelink.Contains(NOUPDATE) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New GEQonlineUpdateException(_clientHash, "Authorization error")
            End If

        Catch ae As AggregateException
            If Not IsNothing(ae.InnerException) Then Throw ae.InnerException Else Throw
        Catch geqonlineUpdateEx As GEQonlineUpdateException
            Throw
        Catch geqonlineEx As GEQonlineException
            Throw
        Catch ex As Exception
            Throw New GEQonlineUpdateException(_clientHash, "Unkonwn error IsLORDARIAUpToDateAsync", ex)
        End Try
    End Function

    ''' <summary>
    ''' Posts the request to ROOTPATH/gequpdate/hash and converts the HTTP outcome into the string
    ''' format that both public methods parse.
    ''' </summary>
    Private Async Function GetLatestUpdate(PMcurrentGEQversion As Double) As Task(Of String)
        Try
            Using client = New HttpClient()

            Dim content = New StringContent(GetJSONstringFrom_API_GEQUPDATE_REQUEST(PMcurrentGEQversion), Encoding.UTF8, "application/json")

            Dim response = Await client.PostAsync(New Uri(String.Format("{0}/gequpdate/{1}", ROOTPATH, _clientHash)), content)    ' mögliche HttpWebResponse-Rückgabecodes: 200 / 400 / 403 (Lizenzfehler) / 404 (kein neues Update) / 500 (Serverfehler)
            Dim responseStr = Await response.Content.ReadAsStringAsync()
            ' The body is parsed before the status is checked, so 403 and 404 bodies also supply a
            ' link and version.
            Dim apiResponse = GEQonline.JsonStringToAPI_LORDARIA(Of API_GEQUPDATE_RESPONSE)(responseStr)

            If response.IsSuccessStatusCode Then
                Return apiResponse.link & GEQonline.SEP & apiResponse.lordariaVersion
            ElseIf response.StatusCode = HttpStatusCode.Forbidden Or response.StatusCode = HttpStatusCode.NotFound Then
                Return NOUPDATE & GEQonline.SEP & CInt(response.StatusCode) & GEQonline.SEP & apiResponse.link & GEQonline.SEP & apiResponse.lordariaVersion     ' 403 (Lizenzfehler) / 404 (kein neues Update)
            Else
                ' Other status codes throw with the status attached. The first catch below
                ' rethrows this unchanged instead of wrapping it.
                Throw New GEQonlineUpdateException(_clientHash, "POST request finished with no success: " + response.ReasonPhrase, response.StatusCode)
            End If
            End Using

        Catch geqonlineUpdateEx As GEQonlineUpdateException
            Throw
        Catch ex As Exception
            Throw New GEQonlineUpdateException(_clientHash, "POST request - gequpdate failed", ex)
        End Try
    End Function

End Class

''' <summary>
''' Update-specific exception carrying the client hash and optionally an HTTP status, so callers can
''' catch it separately from other GEQonlineException cases.
''' </summary>
<Serializable>
Public Class GEQonlineUpdateException
    Inherits GEQonlineException

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Sub New(kdnrhashvalue As String, message As String)
        MyBase.New(kdnrhashvalue, message)
    End Sub

    Public Sub New(kdnrhashvalue As String, message As String, innerException As Exception)
        MyBase.New(kdnrhashvalue, message, innerException)
    End Sub

    Public Sub New(kdnrhashvalue As String, message As String, statusCode As HttpStatusCode)
        MyBase.New(kdnrhashvalue, message, statusCode)
    End Sub

End Class

<DataContract>
Friend Class API_GEQUPDATE_REQUEST
    <DataMember>
    Friend kdnrHash As String
    <DataMember>
    Friend lordariaVersFull As String
    <DataMember>
    Friend lordariaStore As String
End Class
''' <summary>
''' Response body: the server version as an integer, plus the download link.
''' </summary>
<DataContract>
Friend Class API_GEQUPDATE_RESPONSE
    <DataMember>
    Friend lordariaVersion As Integer
    <DataMember>
    Friend link As String
End Class
