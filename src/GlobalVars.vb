' Supplies process-wide settings taken from the environment: marker files on drive C and in the
' user's Documents folder, registry values read through RegistryHelper, and the licence file via
' GEQdataHelper. The marker c:\prog.wri switches both the registry root and the customer number,
' so it changes what every RegistryHelper read returns. Most properties re-check the file system
' on each access; only the storage type is cached after its first evaluation.
Option Strict On
Option Explicit On
Imports System.IO

Public NotInheritable Class GlobalVars
    ''' <summary>
    ''' The members start at 1, so the zero default of Mablage means the type is not yet determined.
    ''' </summary>
    Public Enum AblageTypen
        AblageTypSammel = 1
        AblageTypProjekt = 2
    End Enum

    Protected Sub New()
    End Sub

#Region "alle varibalen"
#Region "Texte"
    Public Const TXT_GEQINSTALL As String = "LORDARIA Installation"
    Public Const TXT_INSTALLFILE As String = "Installationsdatei"
    Public Const TXT_DOWNLOADFAILED As String = "Download nicht möglich." & vbCrLf & "Bitte senden Sie ein Mail an office@vendor.example"


#End Region
#Region "Struktur"

    ''' <summary>
    ''' Cache for MyAblage. It is 0 until the first read and then stays fixed for the life of the
    ''' process.
    ''' </summary>
    Private Shared Mablage As AblageTypen

#End Region
#Region "Properties"
    ''' <summary>
    ''' With c:\prog.wri present the fixed number is returned and no licence file is read; otherwise
    ''' GetKDNR may throw IxreLinException.
    ''' </summary>
    Public Shared ReadOnly Property MyKdnr As String
        Get
            If MyProgWri() Then
                Return "6401001246"
            Else
                Return GEQdataHelper.GetKDNR()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Art der Projektablage (1 = Sammelablage (default), 2 = Projektablage in default)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property MyAblage() As AblageTypen
        Get
            Dim wert As String = ""
            If Mablage = AblageTypen.AblageTypProjekt Or Mablage = AblageTypen.AblageTypSammel Then
                Return Mablage
            End If
            ' With either marker file on drive C, only projektablage.wri in Documents decides, and
            ' the registry is not consulted.
            If MyProgWri() Or MySupportWri() Then
                If File.Exists(Path.Combine(MyDokumentePfad, "projektablage.wri")) Then
                    Mablage = AblageTypen.AblageTypProjekt
                Else
                    Mablage = AblageTypen.AblageTypSammel
                End If
                Return Mablage
            End If
            ' When projektablagetest.wri is in Documents, the same file decides. Otherwise the
            ' "ablage" value under the data key is compared case-insensitively: "Projekt" gives
            ' AblageTypProjekt, while "sammel", any other text or a missing value gives
            ' AblageTypSammel.
            If File.Exists(Path.Combine(MyDokumentePfad, "projektablagetest.wri")) Then
                If File.Exists(Path.Combine(MyDokumentePfad, "projektablage.wri")) Then
                    Mablage = AblageTypen.AblageTypProjekt
                Else
                    Mablage = AblageTypen.AblageTypSammel
                End If
            Else
                If RegistryHelper.ReadRegKeyFromData("ablage", wert) Then
                    If LCase(wert) = "projekt" Then
                        Mablage = AblageTypen.AblageTypProjekt
                    Else
                        Mablage = AblageTypen.AblageTypSammel
                    End If
                Else
                    Mablage = AblageTypen.AblageTypSammel
                End If
            End If
            Return Mablage
        End Get
    End Property

    ''' <summary>
    ''' Ends with a backslash so callers append a subkey directly, e.g. "Software\LORDARIA\" &amp;
    ''' "data".
    ''' </summary>
    Public Shared ReadOnly Property MyRegpfad As String
        Get
            ' RegistryHelper prepends this root to every subkey it opens, so the marker redirects
            ' all registry reads.
            If MyProgWri() Then
                Return "Software\LORDARIA_PROG\"
            Else
                Return "Software\LORDARIA\"
            End If
        End Get
    End Property

    Public Shared ReadOnly Property MyProgWri As Boolean
        Get
            Return File.Exists("c:\prog.wri")
        End Get
    End Property
    Public Shared ReadOnly Property MySupportWri As Boolean
        Get
            Return File.Exists("c:\support.wri")
        End Get
    End Property

    Public Shared ReadOnly Property GEQtoGO As Boolean
        Get
            ' This looks beside the executable, not in Documents, and is re-checked on every
            ' access.
            Return File.Exists(Path.Combine(AktPfad, "datenpfad.wri"))
        End Get
    End Property

    Public Shared ReadOnly Property AktPfad As String
        Get
            Return Application.StartupPath
        End Get
    End Property
    Public Shared ReadOnly Property MyDokumentePfad As String
        Get
            Return System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End Get
    End Property

    ''' <summary>
    ''' The fixed fallback is returned when the installation check fails, the version value is
    ''' absent, or Double.Parse rejects it. Parsing uses the current culture's number format.
    ''' </summary>
    Public Shared ReadOnly Property MyCurrentGEQversion As Double
        Get
            Dim wert As String = ""
            Try
                If Not IsGEQinstalled() Then
                    Return 2011.111111
                Else
                    If RegistryHelper.ReadRegKey("version", "aktversion", wert) Then
                        Return Double.Parse(wert)
                    Else
                        Return 2011.111111
                    End If
                End If
            Catch ex As Exception
                Return 2011.111111
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Installed only when the "aktpfad" value under the pfad key exists and that directory
    ''' contains heizl.exe. Any exception yields False.
    ''' </summary>
    Private Shared Function IsGEQinstalled() As Boolean
        Dim wert As String = ""
        Try
            If RegistryHelper.ReadRegKey("pfad", "aktpfad", wert) Then
                Return File.Exists(Path.Combine(wert, "heizl.exe"))
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#End Region

End Class
