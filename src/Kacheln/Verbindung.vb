Imports System
Imports System.Net
Imports System.Net.Http
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Namespace Kacheln
    ''' <summary>
    ''' Hält einen einzigen geteilten <see cref="HttpClient"/> je Vermittlung. Die wiederverwendeten
    ''' Verbindungen vermeiden die Kosten eines neuen Verbindungsaufbaus (TCP + TLS) je Kachel und
    ''' begrenzen die Anzahl offener Sockets; ein eigener Client je benutzergewähltem Anbieter
    ''' ließe die Sockets unbegrenzt wachsen.
    ''' </summary>
    Friend NotInheritable Class Verbindung
        Private Shared _Client As HttpClient
        Private Shared _Vermittlung As IWebProxy
        Private Shared ReadOnly _Sperre As New Object

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Blocks the calling thread until the whole body has been read. Because neither client has
        ''' a timeout, only Frist can end a request that hangs.
        ''' </summary>
        Friend Shared Function Sende(Anfrage As HttpRequestMessage, Anmeldung As ICredentials, Frist As CancellationToken) As HttpResponseMessage
            If (Anmeldung Is Nothing) Then Return Client().SendAsync(Anfrage, HttpCompletionOption.ResponseContentRead, Frist).GetAwaiter().GetResult

            ' Mit einer Anmeldung kann der geteilte Client nicht genutzt werden (sie lässt sich nicht
            ' je Anfrage setzen), daher wird sie über einen flüchtigen Client hergestellt.
            Using Fluechtig As New HttpClient(New Weiterleitung(ErzeugeHandler(KachelAbruf.Vermittlung, Anmeldung)), disposeHandler:=True) With {.Timeout = Timeout.InfiniteTimeSpan}
                ' ResponseContentRead buffers the body before returning, so the response stays
                ' readable after the transient client and its handler are disposed. No connection
                ' from a credentialed request is kept for reuse.
                Return Fluechtig.SendAsync(Anfrage, HttpCompletionOption.ResponseContentRead, Frist).GetAwaiter().GetResult
            End Using
        End Function

        Private Shared Function Client() As HttpClient
            SyncLock (_Sperre)
                Dim Vermittlung As IWebProxy = KachelAbruf.Vermittlung
                ' The proxy is compared by reference, so any other proxy object, even one with
                ' equal settings, builds a new client. The lock makes concurrent callers share
                ' that one new client.
                If (_Client Is Nothing OrElse Not ReferenceEquals(Vermittlung, _Vermittlung)) Then
                    _Client = New HttpClient(New Weiterleitung(ErzeugeHandler(Vermittlung, Nothing)), disposeHandler:=True) With {.Timeout = Timeout.InfiniteTimeSpan}
                    _Vermittlung = Vermittlung
                End If
                Return _Client
            End SyncLock
        End Function

        Private Shared Function ErzeugeHandler(Vermittlung As IWebProxy, Anmeldung As ICredentials) As HttpClientHandler
            ' Redirects are off so that Weiterleitung alone decides them. Without cookies, the
            ' shared client carries no state from one service to the next. Without decompression,
            ' the bytes arrive as the server sent them. At most 12 parallel connections go to each
            ' host.
            Dim Handler As New HttpClientHandler() With {.AllowAutoRedirect = False, .AutomaticDecompression = DecompressionMethods.None, .UseCookies = False, .MaxConnectionsPerServer = KachelAbruf.Verbindungen}
            If (Vermittlung IsNot Nothing) Then Handler.Proxy = Vermittlung
            If (Anmeldung IsNot Nothing) Then Handler.Credentials = Anmeldung
            Handler.ServerCertificateCustomValidationCallback = AddressOf PruefeZertifikat
            Return Handler
        End Function

        Private Shared Function PruefeZertifikat(Anfrage As HttpRequestMessage, Zertifikat As X509Certificate2, Kette As X509Chain, Fehler As SslPolicyErrors) As Boolean
            Dim Pruefer As Func(Of String, X509Certificate2, X509Chain, SslPolicyErrors, Boolean) = KachelAbruf.Zertifikatspruefung
            ' Without a checker, only a certificate with no policy errors at all is accepted.
            If (Pruefer Is Nothing) Then Return (Fehler = SslPolicyErrors.None)

            ' The checker receives an empty host name when the request has no URI.
            Dim Rechner As String = ""
            If (Anfrage IsNot Nothing AndAlso Anfrage.RequestUri IsNot Nothing) Then Rechner = Anfrage.RequestUri.Host
            Return Pruefer(Rechner, Zertifikat, Kette, Fehler)
        End Function
    End Class
End Namespace
