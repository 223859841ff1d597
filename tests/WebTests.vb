Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Kacheln
Imports NORNERIO.Standard.WebTile.Karte
Imports NORNERIO.Standard.WebTile.Projektion
Imports NORNERIO.Standard.WebTile.Provider
Imports NORNERIO.Standard.WebTile.Wms

''' <summary>
''' Die Abrufe über HTTP, gegen den Stand-in-Server und gegen eigene Prüfserver.
''' </summary>
Public Class WebTests

    ''' <summary>
    ''' The URL template on the Stub server uses named {z}, {x} and {y} placeholders.
    ''' </summary>
    Private Shared ReadOnly Property Vorlage As String
        Get
            Return Stub.Anschrift & "tiles/{z}/{x}/{y}.png"
        End Get
    End Property

    ''' <summary>
    ''' Zählt die ganz durchsichtigen Bildpunkte einer Kachel.
    ''' </summary>
    Private Shared Function Durchsichtige(Daten As Byte()) As Integer
        Dim Anzahl As Integer = 0
        Using Bild As New Bitmap(New IO.MemoryStream(Daten))
            For X = 0 To Bild.Width - 1
                For Y = 0 To Bild.Height - 1
                    ' Only fully transparent pixels, with alpha 0, are counted; partly transparent
                    ' ones are not.
                    If Bild.GetPixel(X, Y).A = 0 Then Anzahl += 1
                Next
            Next
        End Using
        Return Anzahl
    End Function

    <Fact>
    Public Sub UrlKachelProviderHoltKachelnVomServer()
        ' The provider covers zoom levels 0 to 19 and fills the template from the tile and zoom.
        Dim Dienst As New UrlKachelProvider(Guid.NewGuid(), "Stub", MercatorProjektion.Instanz, Vorlage, 0, 19)
        Dim Daten As Byte() = Dienst.HoleKachel(New KachelPunkt(1, 3), 2)
        ' KachelAbruf.AlsBild decodes the fetched bytes, and the server's tile must be 256 pixels
        ' square.
        Using Bild = KachelAbruf.AlsBild(Daten)
            Assert.Equal(New Size(256, 256), Bild.Size)
        End Using
        ' Von unten gezählt: Zeile 0 ist auf Stufe 2 die Zeile 3 von oben
        Dim VonUnten As New UrlKachelProvider(Guid.NewGuid(), "TMS", MercatorProjektion.Instanz, Vorlage, 0, 19, "", True)
        ' The added True makes rows count from the bottom. Zoom 2 has 4 rows, so row 0 from the
        ' bottom is row 4-1-0 = 3 from the top, and the bytes must equal the tile fetched above.
        Assert.Equal(Daten, VonUnten.HoleKachel(New KachelPunkt(1, 0), 2))
        ' {s} verteilt die Kacheln über die Rechnerbuchstaben
        Dim Verteilt As New UrlKachelProvider(Guid.NewGuid(), "abc", MercatorProjektion.Instanz, "http://{s}.test/{z2}/{x}/{y}", 0, 19, "abc")
        ' {z2} writes the zoom as two digits ("04"), and {s} takes one letter from "abc": these
        ' three tiles expect a, b and c.
        Assert.Equal("http://a.test/04/0/0", Verteilt.KachelAnschrift(New KachelPunkt(0, 0), 4))
        Assert.Equal("http://b.test/04/1/0", Verteilt.KachelAnschrift(New KachelPunkt(1, 0), 4))
        Assert.Equal("http://c.test/04/3/1", Verteilt.KachelAnschrift(New KachelPunkt(3, 1), 4))
    End Sub

    <Fact>
    Public Sub KartendiensteBauenIhreAnschriften()
        Dim Kachel As New KachelPunkt(3, 1)
        ' Each preset fills zoom, column and row into its own template, and for tile 3,1 these
        ' presets all pick the subdomain c.
        Assert.Equal("https://c.tile.openstreetmap.de/tiles/osmde/5/3/1.png", Kartendienste.OpenStreetMapDe.KachelAnschrift(Kachel, 5))
        Assert.Equal("https://c.tile.opentopomap.org/5/3/1.png", Kartendienste.OpenTopoMap.KachelAnschrift(Kachel, 5))
        Assert.Equal("https://c.maps.multibasecs.de/styles/osm/5/3/1.png", Kartendienste.Maps34uOsm.KachelAnschrift(Kachel, 5))
        Assert.Equal("https://c.maps.multibasecs.de/styles/opendtk/5/3/1.png", Kartendienste.Maps34uDtk.KachelAnschrift(Kachel, 5))
        ' Beim BKG steht die Zeile vor der Spalte
        Assert.Equal("https://sgx.geodatenzentrum.de/wmts_topplus_web_open/tile/1.0.0/web/default/WEBMERCATOR/5/1/3.png",
                     Kartendienste.BkgTopPlusOpen.KachelAnschrift(Kachel, 5))
    End Sub

    <Fact>
    Public Sub NummernKachelProviderLegtDieOberschichtDarueber()
        ' NummernKachelProvider takes numbered placeholders in place of the named ones used by
        ' UrlKachelProvider.
        Dim Grundmuster As String = Stub.Anschrift & "tiles/{0}/{2}/{1}.png"
        ' The overlay is a WMS GetMap request with TRANSPARENT=TRUE. Its image is laid over the
        ' base tile.
        Dim Obermuster As String = Stub.Anschrift & "wms?REQUEST=GetMap&VERSION=1.1.1&LAYERS=strassen&BBOX=0,0,1,1" &
                                   "&WIDTH=256&HEIGHT=256&FORMAT=image/png&SRS=EPSG:3857&TRANSPARENT=TRUE&Z={0}"
        Dim Kachel As New KachelPunkt(2, 1)
        Dim Grund As Byte() = New NummernKachelProvider(Guid.NewGuid(), "Grund", MercatorProjektion.Instanz, Grundmuster, 0, 19).HoleKachel(Kachel, 3)
        ' The same tile is fetched once without the overlay and once with it, so the two results
        ' can be compared pixel by pixel.
        Dim Gesamt As Byte() = New NummernKachelProvider(Guid.NewGuid(), "Mit", MercatorProjektion.Instanz, Grundmuster, 0, 19, Obermuster).HoleKachel(Kachel, 3)
        ' Wo die Oberschicht durchsichtig ist, bleibt die Kachel; ihre Linie liegt darüber
        Assert.True(Gleicht(FarbeIn(Grund, 140, 140), FarbeIn(Gesamt, 140, 140)))
        ' The left edge at x 0, y 140 shows the overlay's line colour instead of the base tile.
        Assert.True(Gleicht(Color.Firebrick, FarbeIn(Gesamt, 0, 140)))
        ' Ohne Antwort der Oberschicht kommt die Kachel unverändert
        Dim Ohne As New NummernKachelProvider(Guid.NewGuid(), "Ohne", MercatorProjektion.Instanz, Grundmuster, 0, 19, Stub.Anschrift & "fehlt/{0}")
        ' An overlay URL that brings no image leaves the base tile byte for byte unchanged, not
        ' merely alike.
        Assert.Equal(Grund, Ohne.HoleKachel(Kachel, 3))
    End Sub

    <Fact>
    Public Sub WmsFaehigkeitenUndKartenVomServer()
        Dim Faehigkeiten As WmsFaehigkeiten = WmsFaehigkeiten.Abrufen(Stub.Anschrift & "wms")
        Assert.Equal(WmsFassung.Fassung111, Faehigkeiten.Fassung)
        Assert.Equal({"strassen", "gewaesser"}, Faehigkeiten.Ebenen.Select(Function(Ebene) Ebene.Name))
        ' KartenAnschrift is the GetMap URL read from the document. It ends in "?", so parameters
        ' can be appended directly.
        Assert.Equal(Stub.Anschrift & "wms?", Faehigkeiten.KartenAnschrift)
        Assert.Contains("image/png", Faehigkeiten.KartenFormate)

        ' The WMS provider uses the fixed BkgTopPlusOpen grid. Its base URL is the GetMap URL plus
        ' SERVICE and VERSION, and the first layer is the one requested.
        Dim Dienst As New WmsKachelProvider(Guid.NewGuid(), "WMS", FesteKachelraster.BkgTopPlusOpen) With {
            .Grundanschrift = Faehigkeiten.KartenAnschrift & "SERVICE=WMS&VERSION=1.1.1",
            .Ebene = Faehigkeiten.Ebenen(0).Name, .Koordinatensystem = "EPSG:3857", .Format = "image/png"}
        Dim Kachel As New KachelPunkt(8, 5)
        Dim Daten As Byte() = Dienst.HoleKachel(Kachel, 4)
        Assert.NotNull(Daten)
        ' A plain map tile from the server has no fully transparent pixel.
        Assert.Equal(0, Durchsichtige(Daten))

        ' Zusatzebene mit durchscheinendem Weiß
        Dienst.Zusatzebenen = "gewaesser"
        ' Freifarbe names white, so white areas of the tile now come back fully transparent.
        Dienst.Freifarbe = &HFFFFFF
        Assert.True(Durchsichtige(Dienst.HoleKachel(Kachel, 4)) > 0)

        ' Eine abgewiesene Anfrage
        Dienst.Ebene = "nix"
        ' An unknown layer makes HoleKachel return Nothing and mark the fetch as refused.
        ' LetzteMeldung then carries the service's own exception text.
        Assert.Null(Dienst.HoleKachel(Kachel, 4))
        Assert.True(Dienst.LetzterAbrufVerweigert)
        Assert.Contains("Die Ebene nix gibt es nicht.", Dienst.LetzteMeldung)
    End Sub

    <Fact>
    Public Sub KachelAbrufFolgtSeinenRegeln()
        Dim Bild As Byte() = Kachelbild(Color.Red)
        ' The server handler routes by path: /status/N answers with code N, /seite sends HTML,
        ' /weiter redirects with 302 to /bild, and anything else gets the PNG.
        Using Server As New Pruefserver(
            Sub(Anfrage)
                Dim Pfad As String = Anfrage.Request.Url.AbsolutePath
                If Pfad.StartsWith("/status/") Then
                    ' Substring(8) skips the eight characters of "/status/" and leaves the status
                    ' code.
                    Pruefserver.Sende(Anfrage, CInt(Pfad.Substring(8)), "text/plain")
                ElseIf Pfad = "/seite" Then
                    Pruefserver.Sende(Anfrage, 200, "text/html", Encoding.UTF8.GetBytes("<html>" & vbLf & "  <body>   Kein   Bild </body>" & vbCrLf & "</html>"))
                ElseIf Pfad = "/weiter" Then
                    Anfrage.Response.RedirectLocation = "/bild"
                    Pruefserver.Sende(Anfrage, 302, "text/plain")
                Else
                    Pruefserver.Sende(Anfrage, 200, "image/png", Bild)
                End If
            End Sub)

            ' Hole returns its message and the refusal flag through these ByRef variables.
            Dim Meldung As String = "", Verweigert As Boolean
            ' Endgültige Abweisungen werden nicht wiederholt
            For Each Status In {401, 403, 404, 410}
                Dim Vorher As Integer = Server.Anzahl
                Assert.Null(KachelAbruf.Hole(Server.Anschrift & "status/" & Status, "", Nothing, Meldung, Verweigert))
                Assert.True(Verweigert)
                ' Each of these final refusals costs exactly one request: Server.Anzahl grows by
                ' 1.
                Assert.Equal(Vorher + 1, Server.Anzahl)
            Next
            ' Andere Fehler werden zweimal versucht
            Dim Zuvor As Integer = Server.Anzahl
            ' A 500 is tried twice and is not flagged as refused.
            Assert.Null(KachelAbruf.Hole(Server.Anschrift & "status/500", "", Nothing, Meldung, Verweigert))
            Assert.False(Verweigert)
            Assert.Equal(Zuvor + 2, Server.Anzahl)
            ' Eine Antwort ohne Bild wird zur Meldung
            Assert.Null(KachelAbruf.Hole(Server.Anschrift & "seite", "", Nothing, Meldung, Verweigert))
            ' The message reports the content type and collapses runs of spaces and line breaks in
            ' the body into single spaces.
            Assert.Equal("Der Dienst antwortete mit text/html statt eines Bildes: <html> <body> Kein Bild </body> </html>", Meldung)
            ' An answer with no image counts as refused.
            Assert.True(Verweigert)

            ' Kopfzeilen
            Assert.Equal(Bild, KachelAbruf.Hole(Server.Anschrift & "bild", "http://verweis.test/", New Zugangsdaten(Zugangsart.ZugangOderMarke, "a", "b")))
            ' Server.Anfragen pairs each request path with its headers, so the last entry belongs
            ' to the /bild request just made.
            Dim Koepfe = Server.Anfragen.Last().Value
            ' Every fetch sends KachelAbruf.Kennung as the User-Agent and the second argument as
            ' the Referer.
            Assert.Equal(KachelAbruf.Kennung, Koepfe("User-Agent"))
            Assert.Equal("http://verweis.test/", Koepfe("Referer"))
            Assert.Equal("Basic YTpi", Koepfe("Authorization"))
            ' A token credential is sent in Bearer form.
            KachelAbruf.Hole(Server.Anschrift & "bild", "", New Zugangsdaten(Zugangsart.Marke, Marke:="geheim"))
            Assert.Equal("Bearer geheim", Server.Anfragen.Last().Value("Authorization"))

            ' Eine Weiterleitung wird ohne Anmeldung verfolgt
            Assert.Equal(Bild, KachelAbruf.Hole(Server.Anschrift & "weiter", "", New Zugangsdaten(Zugangsart.Marke, Marke:="geheim")))
            ' Skipping all but the last two requests leaves the redirect and the request that
            ' followed it.
            Dim Letzte = Server.Anfragen.Skip(Server.Anzahl - 2).ToList()
            Assert.Equal({"/weiter", "/bild"}, Letzte.Select(Function(Eintrag) Eintrag.Key))
            Assert.Equal("Bearer geheim", Letzte(0).Value("Authorization"))
            ' The Authorization header goes to /weiter but is dropped on the followed /bild
            ' request, although both are on the same host.
            Assert.Null(Letzte(1).Value("Authorization"))
        End Using
    End Sub

    ''' <summary>
    ''' Leitet jede Anfrage an a.test nach http://b.test/ weiter und beantwortet die übrigen.
    ''' </summary>
    Private Class Umleiter
        Inherits HttpMessageHandler

        ''' <summary>
        ''' Every request URI is recorded, so the test can count hops and see the final target.
        ''' </summary>
        Public ReadOnly Anfragen As New List(Of Uri)

        Protected Overrides Function SendAsync(Anfrage As HttpRequestMessage, Abbruch As Threading.CancellationToken) As Task(Of HttpResponseMessage)
            Anfragen.Add(Anfrage.RequestUri)
            If Anfrage.RequestUri.Host <> "a.test" Then Return Task.FromResult(New HttpResponseMessage(HttpStatusCode.OK))
            Dim Antwort As New HttpResponseMessage(HttpStatusCode.Found)
            Antwort.Headers.Location = New Uri("http://b.test/ziel")
            Return Task.FromResult(Antwort)
        End Function
    End Class

    <Fact>
    Public Sub WeiterleitungVonHttpsNachHttpWirdNichtVerfolgt()
        Dim Geber As New Umleiter()
        ' Weiterleitung wraps Geber as its inner handler, and the invoker sends through both.
        Using Aufrufer As New HttpMessageInvoker(New Weiterleitung(Geber))
            ' A redirect from https to http is not followed: the 302 comes back as is, after a
            ' single request.
            Dim Antwort = Aufrufer.SendAsync(New HttpRequestMessage(HttpMethod.Get, "https://a.test/x"), Threading.CancellationToken.None).Result
            Assert.Equal(HttpStatusCode.Found, Antwort.StatusCode)
            Assert.Single(Geber.Anfragen)
            ' A redirect from http to http is followed, so the second request reaches b.test and
            ' returns 200.
            Antwort = Aufrufer.SendAsync(New HttpRequestMessage(HttpMethod.Get, "http://a.test/x"), Threading.CancellationToken.None).Result
            Assert.Equal(HttpStatusCode.OK, Antwort.StatusCode)
            Assert.Equal("http://b.test/ziel", Geber.Anfragen.Last().AbsoluteUri)
        End Using
    End Sub

    <Fact>
    Public Sub KartenBildAusDemServer()
        Dim Bereich As RechteckLatLng = RechteckLatLng.AusKanten(0, 10, 10, 0)
        Dim Dienst As New UrlKachelProvider(Guid.NewGuid(), "Stub", MercatorProjektion.Instanz, Vorlage, 0, 19)
        Using Ergebnis = KartenBild.Erzeuge(Dienst, Bereich, 300, 200)
            ' Auf Stufe 5 wäre der Bereich höher als das Bild und würde abgeschnitten
            Assert.Equal(4, Ergebnis.Zoom)
            Assert.Equal(New Size(300, 200), Ergebnis.Bild.Size)
            Assert.True(Ergebnis.Vollstaendig)
        End Using

        ' Kacheln in ungeraden Spalten weist der Server ab
        Using Server As New Pruefserver(
            Sub(Anfrage)
                ' Splitting "/z/x/y.png" at "/" gives "", z, x and "y.png", so Teile(2) is the
                ' column.
                Dim Teile As String() = Anfrage.Request.Url.AbsolutePath.Split("/"c)
                Pruefserver.Sende(Anfrage, If(CInt(Teile(2)) Mod 2 = 1, 404, 200), "image/png", Kachelbild(Color.Red))
            End Sub)
            Dim Teilweise As New UrlKachelProvider(Guid.NewGuid(), "Teilweise", MercatorProjektion.Instanz, Server.Anschrift & "{z}/{x}/{y}.png", 0, 19)
            Using Ergebnis = KartenBild.Erzeuge(Teilweise, Bereich, 300, 200)
                ' Recomputing the tile list from the result's extent and zoom gives the set
                ' Erzeuge fetched, so the odd columns in it are the expected missing tiles.
                Dim Kacheln = MercatorProjektion.Instanz.Kachelliste(Ergebnis.Ausdehnung, Ergebnis.Zoom)
                Assert.Equal(Kacheln.Where(Function(Kachel) Kachel.X Mod 2 = 1).Count(), Ergebnis.FehlendeKacheln)
                Assert.True(Ergebnis.FehlendeKacheln > 0)
            End Using
        End Using

        ' Früher Abbruch: keine Kachel kommt, nach der ersten Gruppe wird aufgegeben
        Using Server As New Pruefserver(Sub(Anfrage) Pruefserver.Sende(Anfrage, 404, "text/plain"))
            Dim Nichts As New UrlKachelProvider(Guid.NewGuid(), "Nichts", MercatorProjektion.Instanz, Server.Anschrift & "{z}/{x}/{y}.png", 0, 19)
            ' With HoechstensFehlend at 0 and a server that refuses everything, Erzeuge gives up
            ' after its first batch of requests.
            Using Ergebnis = KartenBild.Erzeuge(Nichts, Bereich, 600, 400, HoechstensFehlend:=0)
                Dim Kacheln = MercatorProjektion.Instanz.Kachelliste(Ergebnis.Ausdehnung, Ergebnis.Zoom)
                ' Every tile of the image counts as missing, including those never requested.
                Assert.Equal(Kacheln.Count, Ergebnis.FehlendeKacheln)
                ' No more requests arrive than one concurrent group of KartenBild.Gleichzeitig,
                ' and fewer than there are tiles.
                Assert.True(Server.Anzahl <= KartenBild.Gleichzeitig AndAlso Server.Anzahl < Kacheln.Count)
            End Using
        End Using
    End Sub

End Class
