Imports System
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports System.Threading.Tasks

Namespace Kacheln
    ''' <summary>
    ''' Folgt Weiterleitungen selbst, damit beim Übergang von einem fremden Kachelrechner zu einem
    ''' angeforderten Quellenrechner (und zurück) keine Anmeldedaten und kein Anfragetext an den
    ''' falschen Rechner gelangen. Die Weiterleitung des zugrunde liegenden Handlers bleibt abgeschaltet;
    ''' statt Anforderungskopfdaten wird nach jedem Sprung auf den neuen Ort neu aufgebaut, ohne
    ''' <c>Authorization</c> und ohne <c>Host</c>.
    ''' </summary>
    Friend NotInheritable Class Weiterleitung
        Inherits DelegatingHandler

        ''' <summary>
        ''' This allows the first request plus up to 50 followed redirects. After that, the last
        ''' response is returned even if it is still a redirect.
        ''' </summary>
        Friend Const MaxSpruenge As Integer = 50

        Friend Sub New(Innerer As HttpMessageHandler)
            MyBase.New(Innerer)
        End Sub

        Private Shared Function Weiterleitungsziel(Anfrage As HttpRequestMessage, Antwort As HttpResponseMessage) As Uri
            ' 304 and the other 3xx codes are not followed and reach the caller unchanged.
            Select Case CInt(Antwort.StatusCode)
                Case 300, 301, 302, 303, 307, 308
                Case Else
                    Return Nothing
            End Select
            Dim Ziel As Uri = Antwort.Headers.Location
            If (Ziel Is Nothing) Then Return Nothing
            ' A relative Location is resolved against the URI of the request that received it, not
            ' the original one.
            If Not (Ziel.IsAbsoluteUri) Then Ziel = New Uri(Anfrage.RequestUri, Ziel)
            ' Any other scheme ends the following, and the redirect response itself is returned.
            If (Ziel.Scheme <> Uri.UriSchemeHttp AndAlso Ziel.Scheme <> Uri.UriSchemeHttps) Then Return Nothing
            ' Eine Herabstufung auf Klartext ließe Anmeldedaten und Inhalte vom verschlüsselten Abruf
            ' ungeschützt laufen.
            If (Anfrage.RequestUri.Scheme = Uri.UriSchemeHttps AndAlso Ziel.Scheme = Uri.UriSchemeHttp) Then Return Nothing
            Return Ziel
        End Function

        Private Shared Function Folgeanfrage(Anfrage As HttpRequestMessage, Status As HttpStatusCode, Ziel As Uri) As HttpRequestMessage
            ' 300/301/302 folgen der HTTP-Überlieferung: Ein POST wird in einen GET umgewandelt und verliert
            ' seinen Anfrageinhalt. 303 wandelt jede Anfrageart in GET, 307/308 erhalten die Anfrageart
            ' und den Anfrageinhalt.
            Dim InGet As Boolean = False
            Select Case CInt(Status)
                Case 300, 301, 302
                    InGet = (Anfrage.Method = HttpMethod.Post)
                Case 303
                    InGet = (Anfrage.Method <> HttpMethod.Get AndAlso Anfrage.Method <> HttpMethod.Head)
            End Select
            ' The same content object is handed on, not copied.
            Dim Nachfolger As New HttpRequestMessage(If(InGet, HttpMethod.Get, Anfrage.Method), Ziel) With {.Version = Anfrage.Version}
            If Not (InGet) Then Nachfolger.Content = Anfrage.Content
            For Each Kopf As KeyValuePair(Of String, IEnumerable(Of String)) In Anfrage.Headers
                ' Authorization is dropped on every hop, even when the host stays the same.
                If (String.Equals(Kopf.Key, "Authorization", StringComparison.OrdinalIgnoreCase)) Then Continue For
                ' Host is dropped so that the new URI determines it.
                If (String.Equals(Kopf.Key, "Host", StringComparison.OrdinalIgnoreCase)) Then Continue For
                Nachfolger.Headers.TryAddWithoutValidation(Kopf.Key, Kopf.Value)
            Next
            Return Nachfolger
        End Function

        Protected Overrides Async Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
            Dim Anfrage As HttpRequestMessage = request
            Dim Antwort As HttpResponseMessage = Await MyBase.SendAsync(Anfrage, cancellationToken).ConfigureAwait(False)
            ' This counts requests sent, starting with the first.
            Dim Spruenge As Integer = 1
            Dim Ziel As Uri = Weiterleitungsziel(Anfrage, Antwort)
            While (Ziel IsNot Nothing)
                Anfrage = Folgeanfrage(Anfrage, Antwort.StatusCode, Ziel)
                ' Disposed before the next send, so its connection is released rather than held
                ' for the whole chain.
                Antwort.Dispose()
                Antwort = Await MyBase.SendAsync(Anfrage, cancellationToken).ConfigureAwait(False)
                Spruenge += 1
                ' The check comes after the send, so the response to the last allowed request is
                ' returned without asking whether it redirects again.
                If (Spruenge > MaxSpruenge) Then Exit While
                Ziel = Weiterleitungsziel(Anfrage, Antwort)
            End While
            Return Antwort
        End Function
    End Class
End Namespace
