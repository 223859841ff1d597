Imports System.Net.Http
Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Kacheln
Imports NORNERIO.Standard.WebTile.Steuerung

''' <summary>
''' Die kleinen Teile, auf denen die Aufgaben ruhen.
''' </summary>
Public Class TeileTests

    <Fact>
    Public Sub DienstNummerIstBestaendigUndNieNegativ()
        Dim Kennung As New Guid("c2f3a861-7d54-4b98-a120-5e9c73d1f847")
        ' The number depends only on the Guid value: a Guid rebuilt from its string form gives the
        ' same number, and Guid.Empty gives a different one.
        Assert.Equal(DienstNummer.Fuer(Kennung), DienstNummer.Fuer(New Guid(Kennung.ToString())))
        Assert.NotEqual(DienstNummer.Fuer(Kennung), DienstNummer.Fuer(Guid.Empty))
        ' 200 random Guids probe that Fuer never returns a negative number.
        For i = 1 To 200
            Assert.True(DienstNummer.Fuer(Guid.NewGuid()) >= 0)
        Next
    End Sub

    <Fact>
    Public Sub ZugangsdatenWeisenSichAus()
        ' Zugangsart.Ohne counts as empty whatever values are set.
        Assert.True(New Zugangsdaten(Zugangsart.Ohne, "a", "b", "c").IstLeer)
        ' ZugangOderMarke with a blank name counts as empty even though a password is given.
        Assert.True(New Zugangsdaten(Zugangsart.ZugangOderMarke, " ", "b").IstLeer)
        ' Marke with only a token set is not empty.
        Assert.False(New Zugangsdaten(Zugangsart.Marke, Marke:="m").IstLeer)

        ' The helper runs WeiseAus on a throwaway request and returns the Authorization header
        ' text, or "" when none was set.
        Dim Kopf = Function(Daten As Zugangsdaten)
                       Using Anfrage As New HttpRequestMessage(HttpMethod.Get, "http://test/")
                           Daten.WeiseAus(Anfrage)
                           Return If(Anfrage.Headers.Authorization Is Nothing, "", Anfrage.Headers.Authorization.ToString())
                       End Using
                   End Function
        ' With both name and password present, ZugangOderMarke chooses the Basic scheme over the
        ' token.
        Assert.Equal("Basic YTpi", Kopf(New Zugangsdaten(Zugangsart.ZugangOderMarke, "a", "b", "m")))
        ' Ohne Kennwort gilt die Marke
        Assert.Equal("Bearer m", Kopf(New Zugangsdaten(Zugangsart.ZugangOderMarke, "a", "", "m")))
        ' Marke sends only the Bearer token and ignores name and password.
        Assert.Equal("Bearer m", Kopf(New Zugangsdaten(Zugangsart.Marke, "a", "b", "m")))
        ' Ohne sets no header at all.
        Assert.Equal("", Kopf(New Zugangsdaten(Zugangsart.Ohne, "a", "b", "m")))
        ' Marke without a token sets no header either.
        Assert.Equal("", Kopf(New Zugangsdaten(Zugangsart.Marke, "a", "b")))
    End Sub

    <Fact>
    Public Sub RechteckeSchneidenBeschneidenUndEnthalten()
        Dim Rechteck As RechteckLatLng = RechteckLatLng.AusKanten(0, 10, 10, 0)
        ' Clipping against lng 5 to 20, lat 5 to 20 keeps the overlap of lng 5 to 10, lat 5 to 10.
        Assert.Equal(RechteckLatLng.AusKanten(5, 10, 10, 5), Rechteck.Beschnitten(RechteckLatLng.AusKanten(5, 20, 20, 5)))
        ' Nur berührende Kanten schneiden nicht
        Assert.Equal(RechteckLatLng.Leer, Rechteck.Beschnitten(RechteckLatLng.AusKanten(10, 10, 20, 0)))
        ' This box shares only the right edge at lng 10.
        Assert.False(Rechteck.Schneidet(RechteckLatLng.AusKanten(10, 10, 20, 0)))
        ' This box shares only the bottom edge at lat 0.
        Assert.False(Rechteck.Schneidet(RechteckLatLng.AusKanten(0, 0, 10, -10)))
        Assert.True(Rechteck.Schneidet(RechteckLatLng.AusKanten(9, 1, 20, -5)))
        ' Halboffen: linke und obere Kante gehören dazu, rechte und untere nicht
        Assert.True(Rechteck.Enthaelt(New PunktLatLng(10, 0)))
        ' PunktLatLng takes latitude first. So (10, 0) above is the top-left corner and is
        ' included, (5, 10) sits on the right edge and (0, 5) on the bottom edge, and both of
        ' these are excluded.
        Assert.False(Rechteck.Enthaelt(New PunktLatLng(5, 10)))
        Assert.False(Rechteck.Enthaelt(New PunktLatLng(0, 5)))
        Assert.True(Rechteck.Enthaelt(New PunktLatLng(0.001, 9.999)))
    End Sub

    <Fact>
    Public Sub VieleckEnthaeltOhneLoecher()
        Dim Flaeche As New Vieleck({New PunktLatLng(0, 0), New PunktLatLng(10, 0), New PunktLatLng(10, 10), New PunktLatLng(0, 10)})
        Flaeche.Loecher.Add(New List(Of PunktLatLng) From {New PunktLatLng(4, 4), New PunktLatLng(6, 4), New PunktLatLng(6, 6), New PunktLatLng(4, 6)})
        Assert.True(Flaeche.Enthaelt(New PunktLatLng(2, 2)))
        ' A point inside the hole from 4 to 6 is not contained, although it lies within the outer
        ' square.
        Assert.False(Flaeche.Enthaelt(New PunktLatLng(5, 5)))
        ' Lng 11 lies outside the 0 to 10 square.
        Assert.False(Flaeche.Enthaelt(New PunktLatLng(5, 11)))
        Flaeche.IstSichtbar = False
        ' Once the polygon is hidden, it contains nothing, not even a point in its interior.
        Assert.False(Flaeche.Enthaelt(New PunktLatLng(2, 2)))
    End Sub

    <Fact>
    Public Sub LinienzugTrifftInnerhalbDerToleranz()
        ' Through Bild, the points become pixels (0,0), (10,0) and (10,10): one horizontal segment
        ' along y 0, then one vertical segment along x 10.
        Dim Zug As New Linienzug({New PunktLatLng(0, 0), New PunktLatLng(0, 10), New PunktLatLng(10, 10)})
        ' Grad unmittelbar als Bildpunkte
        Dim Bild As Func(Of PunktLatLng, Point) = Function(Punkt) New Point(CInt(Punkt.Lng), CInt(Punkt.Lat))
        ' Point (5,3) is 3 away from the first segment, and a distance equal to the tolerance
        ' still hits. Point (5,4) is 4 away and misses.
        Assert.True(Zug.Trifft(New Point(5, 3), Bild, 3))
        Assert.False(Zug.Trifft(New Point(5, 4), Bild, 3))
        ' Hinter dem Ende zählt der Abstand zum Endpunkt
        Assert.True(Zug.Trifft(New Point(13, 13), Bild, 4.3))
        ' Point (13,13) lies past the end (10,10) at a distance of sqrt(18), about 4.243, which is
        ' between 4.2 and 4.3.
        Assert.False(Zug.Trifft(New Point(13, 13), Bild, 4.2))
        ' Point (11,5) is 1 away from the vertical segment.
        Assert.True(Zug.Trifft(New Point(11, 5), Bild, 1))
        Zug.IstSichtbar = False
        ' A hidden line hits nothing, even a point lying on it.
        Assert.False(Zug.Trifft(New Point(5, 0), Bild, 3))
    End Sub

    <Fact>
    Public Sub EbenenlisteVerschiebtUndFindet()
        Dim Liste As New Ebenenliste From {New Kartenebene("a"), New Kartenebene("b"), New Kartenebene("c"), New Kartenebene("d")}
        Dim Meldungen As Integer = 0
        AddHandler Liste.Geaendert, Sub() Meldungen += 1
        ' Verschiebe(0, 3) moves "a" from the front to index 3, and the others close up.
        Liste.Verschiebe(0, 3)
        Assert.Equal({"b", "c", "d", "a"}, Liste.Namen)
        ' Verschiebe(3, 1) moves "a" back to index 1.
        Liste.Verschiebe(3, 1)
        Assert.Equal({"b", "a", "c", "d"}, Liste.Namen)
        ' Indices 4 and -1 are out of range, and these calls leave the order unchanged.
        Liste.Verschiebe(0, 4)
        Liste.Verschiebe(-1, 0)
        Assert.Equal({"b", "a", "c", "d"}, Liste.Namen)
        ' Exactly four Geaendert notifications are expected across the four Verschiebe calls.
        Assert.Equal(4, Meldungen)
        ' NachName ignores case, so "A" finds layer "a" at index 1.
        Assert.Same(Liste(1), Liste.NachName("A"))
        Assert.Null(Liste.NachName("x"))

        ' Eine entfernte Ebene meldet sich nicht mehr
        Dim Entfernt As Kartenebene = Liste(0)
        Liste.RemoveAt(0)
        Meldungen = 0
        ' With the counter reset, a marker added to the removed layer must not reach
        ' Liste.Geaendert.
        Entfernt.Markierungen.Add(New Markierung())
        ' The layer still in the list does report its change, which accounts for the single
        ' expected notification.
        Liste(0).Markierungen.Add(New Markierung())
        Assert.Equal(1, Meldungen)
    End Sub

    <Fact>
    Public Sub ZeichenlisteMeldetAddRangeEinmal()
        Dim Liste As New Zeichenliste(Of Integer)
        Dim Meldungen As Integer = 0
        AddHandler Liste.Geaendert, Sub() Meldungen += 1
        ' Three items added at once raise one notification, not three.
        Liste.AddRange({1, 2, 3})
        Assert.Equal(1, Meldungen)
        ' An empty array and Nothing add nothing and raise no notification.
        Liste.AddRange(New Integer() {})
        Liste.AddRange(Nothing)
        Assert.Equal(1, Meldungen)
        Assert.Equal({1, 2, 3}, Liste)
    End Sub

End Class
