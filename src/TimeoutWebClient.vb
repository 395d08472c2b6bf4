Imports System.Net

''' <summary>
''' Classe TimeOut, redefinit webclient visant à une gestion avancée du timeout lors de la rquête, ainsi qu'au téléchargement d'un fichier distant.
''' </summary>
Public Class TimeoutWebClient
    Inherits WebClient
    ''' <summary>
    ''' Default 20000 ms, i.e. 20 seconds.
    ''' </summary>
    Private _Timeout As Integer = 20000
    ''' <summary>
    ''' Timeout utilisé pour gérer le téléchargement du fichier xml. 
    ''' </summary>
    ''' <value>0 , Délai d'attente maximum en millième de secondes</value>
    ''' <returns>Integer, le tmeout en ms</returns>
    ''' <remarks></remarks>

    Public ReadOnly Property Timeout As Integer
        Get
            Return _Timeout
        End Get
    End Property
    ''' <summary>
    ''' Surcharge du constructeur par défaut avec une déclaration du timeout
    ''' </summary>
    ''' <param name="timeout">1000 = 1s, temps d'attente maximum avant d'obtenir une erreur.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal timeout As Integer)
        MyBase.New()
        _Timeout = timeout
        ' Sends the current Windows user's credentials and uses the system proxy settings.
        UseDefaultCredentials = True
        Me.Proxy = WebRequest.DefaultWebProxy
    End Sub
    ''' <summary>
    ''' Surcharge du constructeur par défaut
    ''' <example>Exemple : TimeoutWebClient (20000), cela donne 20 secondes (respecte la syntaxe au millième de seconde)</example>
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        UseDefaultCredentials = True
        Me.Proxy = WebRequest.DefaultWebProxy
    End Sub

    ''' <summary>
    ''' Fonction Get WebRequest
    ''' </summary>
    ''' <param name="address">Timeout de la requête WebCLient de la class GetWebRequest de l'URI entrant</param>
    ''' <returns>Timeout de la requête webclient</returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest

        ' The base request is created first, so WebClient's headers, credentials and proxy are
        ' already applied.
        Dim myWebRequest As WebRequest = MyBase.GetWebRequest(address)

        ' WebRequest.Timeout covers synchronous calls only; the asynchronous WebClient methods do
        ' not use it.
        myWebRequest.Timeout = _Timeout

        Return myWebRequest

    End Function

End Class
