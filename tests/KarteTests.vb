Imports System.Windows.Forms
Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Kacheln
Imports NORNERIO.Standard.WebTile.Projektion
Imports NORNERIO.Standard.WebTile.Provider
Imports NORNERIO.Standard.WebTile.Steuerung

''' <summary>
''' Das Steuerelement: Navigation, Dienstwechsel, Ebenen, Treffer, Ereignisse und Leisten.
''' </summary>
Public Class KarteTests

    ''' <summary>
    ''' Die Karte mit den Mausauslösern des Steuerelements.
    ''' </summary>
    Private Class Pruefkarte
        Inherits WebTileViewer

        ''' <summary>
        ''' The helpers call the protected mouse handlers directly, so tests can drive the control
        ''' without real window messages; a press counts as one left click.
        ''' </summary>
        Public Sub Druecke(X As Integer, Y As Integer)
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0))
        End Sub
        ''' <summary>
        ''' With the default of no button the move is a hover; passing Left makes it part of a drag.
        ''' </summary>
        Public Sub Bewege(X As Integer, Y As Integer, Optional Taste As MouseButtons = MouseButtons.None)
            OnMouseMove(New MouseEventArgs(Taste, 0, X, Y, 0))
        End Sub
        Public Sub Lasse(X As Integer, Y As Integer)
            OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0))
        End Sub
        Public Sub Klicke(X As Integer, Y As Integer)
            OnMouseClick(New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0))
        End Sub
        ''' <summary>
        ''' Delta is passed unchanged as the wheel amount; the tests use 360.
        ''' </summary>
        Public Sub Drehe(X As Integer, Y As Integer, Delta As Integer)
            OnMouseWheel(New MouseEventArgs(MouseButtons.None, 0, X, Y, Delta))
        End Sub
    End Class

    ''' <summary>
    ''' Eine sichtbare Karte 256 x 256 auf schwarzem Grund mit einem Dienst ohne Kacheln.
    ''' </summary>
    Private Shared Function NeueKarte(ByRef Karte As Pruefkarte, Optional Zoom As Integer = 10) As Form
        ' A black background makes every empty spot read as Color.Black in the pixel checks.
        Karte = New Pruefkarte() With {.BackColor = Color.Black}
        ' A service without tiles leaves only the background and the drawn objects in the picture.
        Karte.Dienst = New ZaehlDienst()
        Karte.Zoom = Zoom
        Karte.Position = New PunktLatLng(0, 0)
        ' The caller gets the control through ByRef and disposes the returned form with Using.
        Return ZeigeIn(Karte)
    End Function

    ''' <summary>
    ''' Converts a pixel into a coordinate, so tests can place objects at known screen positions.
    ''' </summary>
    Private Shared Function Stelle(Karte As WebTileViewer, X As Integer, Y As Integer) As PunktLatLng
        Return Karte.NachKoordinate(X, Y)
    End Function

    ''' <summary>
    ''' Fills the whole bitmap with one colour, so any pixel of it can be checked against that
    ''' colour.
    ''' </summary>
    Private Shared Function Bild(Farbe As Color, Breite As Integer, Hoehe As Integer) As Bitmap
        Dim Ergebnis As New Bitmap(Breite, Hoehe)
        Using g As Graphics = Graphics.FromImage(Ergebnis)
            g.Clear(Farbe)
        End Using
        Return Ergebnis
    End Function

    <Fact>
    Public Sub ZoomRechteckUndUmrechnung()
        Dim Karte As Pruefkarte = Nothing
        Using Fenster As Form = NeueKarte(Karte)
            Dim Meldungen As Integer = 0
            AddHandler Karte.ZoomGeaendert, Sub() Meldungen += 1
            ' 25 is clamped to 18 and raises one event; 30 clamps to 18 again, so no change and no
            ' second event; -2 clamps to 0 and raises the second event.
            Karte.Zoom = 25
            Assert.Equal(18, Karte.Zoom)
            Karte.Zoom = 30
            Assert.Equal(1, Meldungen)
            Karte.Zoom = -2
            Assert.Equal(0, Karte.Zoom)
            Assert.Equal(2, Meldungen)

            ' Das Rechteck passt auf Stufe 5 gerade noch in 256 Bildpunkte
            Assert.True(Karte.ZeigeRechteck(RechteckLatLng.AusKanten(0, 10, 10, 0)))
            Assert.Equal(5, Karte.Zoom)
            Assert.Equal(New PunktLatLng(5, 5), Karte.Position)
            ' The 256-pixel view on level 5 spans 256·360/8192 = 11.25° of longitude.
            Assert.Equal(11.25, Karte.Ausschnitt.Breite, 0.000000001)
            Assert.True(Karte.Ausschnitt.Enthaelt(Karte.Position))
            ' Außerhalb des Gültigen
            Assert.False(Karte.ZeigeRechteck(RechteckLatLng.AusKanten(0, 89, 10, 86)))
            Assert.Equal(5, Karte.Zoom)

            ' On this level, converting a pixel to a coordinate and back gives the same pixel.
            Assert.Equal(New Point(37, 91), Karte.NachBildschirm(Karte.NachKoordinate(37, 91)))
        End Using
    End Sub

    <Fact>
    Public Sub ZiehenUndMausrad()
        Dim Karte As Pruefkarte = Nothing
        ' On level 8 the world is 256·256 = 65536 pixels wide, so one pixel is 360/65536 degrees
        ' of longitude.
        Using Fenster As Form = NeueKarte(Karte, 8)
            Dim Gezogen As Integer = 0, Geklickt As Integer = 0
            AddHandler Karte.KarteGezogen, Sub() Gezogen += 1
            AddHandler Karte.MarkierungGeklickt, Sub(Markierung, e) Geklickt += 1
            Dim Vorher As PunktLatLng = Karte.Position

            ' Press, move with the left button held, and release is a 50-pixel drag to the right.
            Karte.Druecke(100, 100)
            Karte.Bewege(150, 100, MouseButtons.Left)
            Karte.Lasse(150, 100)
            Dim Ebene As New Kartenebene()
            ' The marker is placed at the release point after the drag, so the drag itself cannot
            ' touch it.
            Ebene.Markierungen.Add(New Markierung(Stelle(Karte, 150, 100)))
            Karte.Ebenen.Add(Ebene)
            ' Der Klick am Ende des Ziehens trifft nichts, der nächste schon
            Karte.Klicke(150, 95)
            Assert.Equal(1, Gezogen)
            Assert.Equal(0, Geklickt)
            Karte.Klicke(150, 95)
            Assert.Equal(1, Geklickt)
            ' 50 Bildpunkte nach rechts gezogen zeigt weiter westlich
            Assert.Equal(Vorher.Lng - 50 * 360.0 / 65536, Karte.Position.Lng, 0.006)
            Assert.Equal(Vorher.Lat, Karte.Position.Lat, 0.006)

            ' Das Mausrad zoomt eine Stufe und hält den Punkt unter dem Zeiger
            Dim Unter As PunktLatLng = Stelle(Karte, 60, 70)
            Karte.Drehe(60, 70, 360)
            Assert.Equal(9, Karte.Zoom)
            Dim Jetzt As Point = Karte.NachBildschirm(Unter)
            ' A pixel of slack on each axis allows for rounding in the zoom around the pointer.
            Assert.InRange(Jetzt.X, 59, 61)
            Assert.InRange(Jetzt.Y, 69, 71)
        End Using
    End Sub

    <Fact>
    Public Sub DienstwechselUndRasterErneuern()
        Dim Karte As Pruefkarte = Nothing
        Using Fenster As Form = NeueKarte(Karte, 8)
            Karte.Position = New PunktLatLng(51, 13)
            Dim Wechsel As Integer = 0
            AddHandler Karte.KartenartGeaendert, Sub() Wechsel += 1

            ' Gleiche Maßstäbe: gleiche Stufe
            Karte.Dienst = New UrlKachelProvider(Guid.NewGuid(), "BKG", FesteKachelraster.BkgTopPlusOpen, Stub.Anschrift & "tiles/{z}/{x}/{y}.png", 0, 18)
            Assert.Equal(8, Karte.Zoom)
            Assert.Equal(51, Karte.Position.Lat, 0.01)
            Assert.Equal(13, Karte.Position.Lng, 0.01)

            ' Ein Gradnetz mit 0,703125° je Bildpunkt auf Stufe 0 kommt der Stufe 8 auf Stufe 7 am nächsten
            Dim Masse = Enumerable.Range(0, 19).Select(Function(Stufe) 279541132.014 / Math.Pow(2, Stufe)).ToArray()
            Dim Raster = Enumerable.Range(0, 19).Select(Function(Stufe) New KachelGroesse(2L << Stufe, 1L << Stufe)).ToArray()
            Dim Grad = WmtsProjektion.AusProj4("+proj=longlat +ellps=WGS84", -180, 90, Masse, Raster, RechteckLatLng.AusKanten(-180, 90, 180, -90))
            Karte.Dienst = New UrlKachelProvider(Guid.NewGuid(), "Grad", Grad, Stub.Anschrift & "tiles/{z}/{x}/{y}.png", 0, 18)
            ' On level 7 the grid has 0.703125/128 ≈ 0.00549° per pixel, the same as 360/65536 on
            ' Mercator level 8.
            Assert.Equal(7, Karte.Zoom)

            ' Der Bereich des neuen Dienstes begrenzt die Stufe
            Dim Wms As New WmsKachelProvider(Guid.NewGuid(), "WMS", FesteKachelraster.BkgTopPlusOpen)
            Karte.Dienst = Wms
            ' The levels are limited only after the service has been set; RasterErneuern makes the
            ' control take the new range into account.
            Wms.SetzeZoomstufen(10, 12)
            Karte.RasterErneuern(RechteckLatLng.Leer)
            ' The earlier level 7 lies below the new lowest level, so the zoom rises to 10.
            Assert.Equal({10, 10, 12}, {Karte.Zoom, Karte.MinZoom, Karte.MaxZoom})
            Assert.Equal(51, Karte.Position.Lat, 0.01)
            ' Three service changes and one raster refresh give four events.
            Assert.Equal(4, Wechsel)
        End Using
    End Sub

    <Fact>
    Public Sub NeuLadenUndErsatzkacheln()
        Dim Karte As Pruefkarte = Nothing
        ' Level 1 has 2 by 2 tiles, and the loop fills all four.
        Using Fenster As Form = NeueKarte(Karte, 1)
            Dim Dienst As New ZaehlDienst()
            For X = 0 To 1
                For Y = 0 To 1
                    Dienst.Kacheln("1/" & X & "/" & Y) = Kachelbild(Color.Red)
                Next
            Next
            Karte.Dienst = Dienst
            Dim Fertig As Boolean = False
            AddHandler Karte.LadenBeendet, Sub() Fertig = True
            ' Rendering starts loading; the picture is not needed, only the LadenBeendet event
            ' that WarteBis waits for.
            Karte.AlsBild().Dispose()
            Assert.True(WarteBis(Function() Fertig), "erstes Laden")
            ' One service call for each of the four tiles.
            Assert.Equal(4, Dienst.Aufrufe)

            ' Solange die feineren Kacheln fehlen, steht die gröbere dafür ein
            Karte.Zoom = 2
            Assert.True(Gleicht(Color.Red, FarbeAuf(Karte, 64, 64)))
            Karte.Zoom = 1
            Fertig = False
            Dim Vorher As Integer = Dienst.Aufrufe
            ' NeuLaden fetches all four tiles again even though they were already loaded, so the
            ' count grows by four.
            Karte.NeuLaden()
            Karte.AlsBild().Dispose()
            Assert.True(WarteBis(Function() Fertig))
            Assert.Equal(Vorher + 4, Dienst.Aufrufe)

            ' Ein Wechsel während des Ladens zu Kacheln, die schon da sind, beendet das Laden
            Using Server As New Pruefserver(Sub(Anfrage)
                                                Threading.Thread.Sleep(500)
                                                Try
                                                    Pruefserver.Sende(Anfrage, 404, "text/plain")
                                                Catch ex As ObjectDisposedException
                                                    ' Der Test hat den Server dann schon geschlossen
                                                End Try
                                            End Sub)
                Dim Begonnen As Integer = 0
                AddHandler Karte.LadenBegonnen, Sub() Begonnen += 1
                Karte.Dienst = New UrlKachelProvider(Guid.NewGuid(), "Langsam", MercatorProjektion.Instanz, Server.Anschrift & "{z}/{x}/{y}.png", 0, 19)
                Karte.AlsBild().Dispose()
                ' Rendering the slow service started one loading pass.
                Assert.Equal(1, Begonnen)
                Fertig = False
                Karte.Dienst = Dienst
                Karte.AlsBild().Dispose()
                Assert.True(WarteBis(Function() Fertig, 3000))
                ' The switch to the already loaded tiles ended that pass without starting another.
                Assert.Equal(1, Begonnen)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MarkierungenJederArt()
        Dim Karte As Pruefkarte = Nothing
        Using Fenster As Form = NeueKarte(Karte)
            ' The scale bar is turned off so it cannot cover any of the sampled pixels.
            Karte.MassstabAnzeigen = False
            Dim Ebene As New Kartenebene()
            Dim Arten = {Nadelart.Rot, Nadelart.Gruen, Nadelart.RotKlein, Nadelart.BlauKlein, Nadelart.Pfeil, Nadelart.Kreuz, Nadelart.Kreis, Nadelart.Ohne}
            For i = 0 To Arten.Length - 1
                ' The eight kinds sit 30 pixels apart, at x = 30, 60, …, 240 on row 60, and are
                ' checked in that order below.
                Ebene.Markierungen.Add(New Markierung(Stelle(Karte, 30 + 30 * i, 60), Arten(i)))
            Next
            Ebene.Markierungen.Add(New Markierung(Stelle(Karte, 30, 150), Bild(Color.Blue, 10, 20)))
            Ebene.Markierungen.Add(New Markierung(Stelle(Karte, 80, 150)) With {.Bild = Bild(Color.Blue, 10, 20), .BildMittig = True})
            Karte.Ebenen.Add(Ebene)

            Using Aufnahme As Bitmap = DirectCast(Karte.AlsBild(), Bitmap)
                ' Large pins are checked 15 pixels above their point, small ones 8, the arrow 5;
                ' for the cross, a pixel 7 pixels left of the point is red and the point itself
                ' black; the circle is red at its point; the kind without a pin is black above its
                ' point.
                Assert.True(Gleicht(Color.Red, Aufnahme.GetPixel(30, 45)))
                Assert.True(Gleicht(Color.ForestGreen, Aufnahme.GetPixel(60, 45)))
                Assert.True(Gleicht(Color.Red, Aufnahme.GetPixel(90, 52)))
                Assert.True(Gleicht(Color.RoyalBlue, Aufnahme.GetPixel(120, 52)))
                Assert.True(Gleicht(Color.DarkSlateGray, Aufnahme.GetPixel(150, 55)))
                Assert.True(Gleicht(Color.Red, Aufnahme.GetPixel(173, 60)))
                Assert.True(Gleicht(Color.Black, Aufnahme.GetPixel(180, 60)))
                Assert.True(Gleicht(Color.Red, Aufnahme.GetPixel(210, 60)))
                Assert.True(Gleicht(Color.Black, Aufnahme.GetPixel(240, 50)))
                ' Bild unten mittig am Punkt, mit BildMittig in der Mitte
                Assert.True(Gleicht(Color.Blue, Aufnahme.GetPixel(30, 140)))
                Assert.True(Gleicht(Color.Black, Aufnahme.GetPixel(30, 155)))
                Assert.True(Gleicht(Color.Blue, Aufnahme.GetPixel(80, 155)))
            End Using

            ' Eine Symbolquelle ersetzt die gezeichnete Nadel
            Try
                ' SymbolQuelle is set on the class and not on one marker, so it is reset in
                ' Finally to keep other tests unaffected; returning Nothing keeps the drawn pin
                ' for every kind except Gruen.
                Markierung.SymbolQuelle = Function(Art) If(Art = Nadelart.Gruen, Bild(Color.Lime, 6, 6), Nothing)
                Dim Aufnahme As Color = FarbeAuf(Karte, 60, 57)
                Assert.True(Gleicht(Color.Lime, Aufnahme))
                Assert.True(Gleicht(Color.Red, FarbeAuf(Karte, 30, 45)))
            Finally
                Markierung.SymbolQuelle = Nothing
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub VieleckeMitLoechernUndLinienzuege()
        Dim Karte As Pruefkarte = Nothing
        Using Fenster As Form = NeueKarte(Karte)
            Dim Ebene As New Kartenebene()
            ' The square runs from 20 to 120 and its hole from 50 to 90, so (30,30) lies in the
            ' filled ring and (70,70) in the hole.
            Dim Flaeche As New Vieleck({Stelle(Karte, 20, 20), Stelle(Karte, 120, 20), Stelle(Karte, 120, 120), Stelle(Karte, 20, 120)}) With {
                .Fuellfarbe = Color.Blue, .Linienfarbe = Color.Blue}
            Flaeche.Loecher.Add(New List(Of PunktLatLng) From {Stelle(Karte, 50, 50), Stelle(Karte, 90, 50), Stelle(Karte, 90, 90), Stelle(Karte, 50, 90)})
            Ebene.Vielecke.Add(Flaeche)
            Ebene.Linienzuege.Add(New Linienzug({Stelle(Karte, 20, 200), Stelle(Karte, 230, 200)}) With {.Linienfarbe = Color.Red})
            Karte.Ebenen.Add(Ebene)
            Using Aufnahme As Bitmap = DirectCast(Karte.AlsBild(), Bitmap)
                Assert.True(Gleicht(Color.Blue, Aufnahme.GetPixel(30, 30)))
                Assert.True(Gleicht(Color.Black, Aufnahme.GetPixel(70, 70)))
                Assert.True(Gleicht(Color.Red, Aufnahme.GetPixel(100, 200)))
                ' 10 pixels below the line the picture is still black, so the line stays thin.
                Assert.True(Gleicht(Color.Black, Aufnahme.GetPixel(100, 210)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub HinweiseImmerBeiBeruehrungNie()
        Dim Karte As Pruefkarte = Nothing
        Using Fenster As Form = NeueKarte(Karte)
            Dim Nadel As New Markierung(Stelle(Karte, 128, 128)) With {.Hinweis = "Hinweis", .HinweisZeigen = HinweisArt.Immer}
            Dim Ebene As New Kartenebene()
            Ebene.Markierungen.Add(Nadel)
            Karte.Ebenen.Add(Ebene)
            ' Das Hinweisfeld liegt rechts oberhalb der Nadel
            Dim Feld = Function() FarbeAuf(Karte, 142, 103).R > 200
            Assert.True(Feld())
            Nadel.HinweisZeigen = HinweisArt.Nie
            Assert.False(Feld())
            Nadel.HinweisZeigen = HinweisArt.BeiBeruehrung
            Assert.False(Feld())
            ' Hovering 8 pixels above the point, over the pin, shows the hint; moving far away
            ' hides it again.
            Karte.Bewege(128, 120)
            Assert.True(Feld())
            Karte.Bewege(10, 10)
            Assert.False(Feld())

            ' Schrift und Farbe der Markierung: Höhe des hellen Feldes am linken Rand, blaue und
            ' dunkle Punkte am Anfang des Textes
            Dim Masse = Function()
                            Dim Hoehe = 0, Blau = 0, Dunkel = 0
                            Using Aufnahme As Bitmap = DirectCast(Karte.AlsBild(), Bitmap)
                                For y = 0 To 127
                                    Dim Rand = Aufnahme.GetPixel(139, y)
                                    If Rand.R < 200 OrElse Rand.G < 200 OrElse Rand.B < 200 Then Continue For
                                    Hoehe += 1
                                    For x = 140 To 160
                                        Dim Punkt = Aufnahme.GetPixel(x, y)
                                        If Punkt.B > 150 AndAlso Punkt.R < 100 Then Blau += 1
                                        If Punkt.R < 80 AndAlso Punkt.G < 80 AndAlso Punkt.B < 80 Then Dunkel += 1
                                    Next
                                Next
                            End Using
                            Return {Hoehe, Blau, Dunkel}
                        End Function
            Nadel.HinweisZeigen = HinweisArt.Immer
            Dim Vorgabe = Masse()
            ' The default hint text is dark and contains no blue.
            Assert.Equal(0, Vorgabe(1))
            Assert.True(Vorgabe(2) > 0)
            Nadel.HinweisFarbe = Color.Blue
            Nadel.HinweisSchrift = New Font(Karte.Font.FontFamily, 24, FontStyle.Bold)
            Dim Eigen = Masse()
            Assert.True(Eigen(1) > 0)
            ' The bold 24-point font makes the box more than 10 rows taller, and the blue colour
            ' gives blue text pixels.
            Assert.True(Eigen(0) > Vorgabe(0) + 10)
        End Using
    End Sub

    <Fact>
    Public Sub AenderungenZeichnenNeuAusserWennAusgesetzt()
        Dim Karte As Pruefkarte = Nothing
        Using Fenster As Form = NeueKarte(Karte)
            Dim Neu As Integer = 0
            ' Each Invalidated event is one repaint request.
            AddHandler Karte.Invalidated, Sub() Neu += 1
            Dim Ebene As New Kartenebene()
            Karte.Ebenen.Add(Ebene)
            Assert.Equal(1, Neu)
            ' Changing a layer that is already added also requests a repaint.
            Ebene.Linienzuege.Add(New Linienzug())
            Assert.Equal(2, Neu)

            ' Suspending twice nests, so the first resume leaves one suspension open and changes
            ' nothing.
            Karte.ZeichnenAussetzen()
            Karte.ZeichnenAussetzen()
            Ebene.Markierungen.Add(New Markierung())
            Karte.Ebenen.Add(New Kartenebene())
            Karte.ZeichnenFortsetzen()
            Assert.Equal(2, Neu)
            Karte.ZeichnenFortsetzen()
            ' The second resume requests exactly one repaint for both changes made while
            ' suspended.
            Assert.Equal(3, Neu)
        End Using
    End Sub

    <Fact>
    Public Sub TrefferVonObenUndOhneVerborgene()
        Dim Karte As Pruefkarte = Nothing
        Using Fenster As Form = NeueKarte(Karte)
            Dim Ebenen As New List(Of Kartenebene)
            ' "oben" is added last and so lies on top; each query should return its object.
            For Each Name In {"unten", "oben"}
                Dim Ebene As New Kartenebene(Name)
                Ebene.Markierungen.Add(New Markierung(Stelle(Karte, 128, 128)) With {.Tag = Name})
                Ebene.Linienzuege.Add(New Linienzug({Stelle(Karte, 20, 60), Stelle(Karte, 230, 60)}, Name))
                Ebene.Vielecke.Add(New Vieleck({Stelle(Karte, 20, 150), Stelle(Karte, 230, 150), Stelle(Karte, 230, 230), Stelle(Karte, 20, 230)}, Name))
                Karte.Ebenen.Add(Ebene)
                Ebenen.Add(Ebene)
            Next
            ' (128,120) is 8 pixels above the marker point, on the pin; (128,62) is 2 pixels from
            ' the line on row 60; (128,200) lies inside the polygon.
            Dim Treffer = Function() {Karte.MarkierungAn(New Point(128, 120))?.Tag, Karte.LinienzugAn(New Point(128, 62))?.Name, Karte.VieleckAn(New Point(128, 200))?.Name}
            Assert.Equal({"oben", "oben", "oben"}, Treffer())
            Ebenen(1).IstSichtbar = False
            Assert.Equal({"unten", "unten", "unten"}, Treffer())
            Ebenen(1).IstSichtbar = True
            ' Switching off hits on each single object lets the queries fall through to the lower
            ' layer.
            Ebenen(1).Markierungen(0).NimmtTreffer = False
            Ebenen(1).Linienzuege(0).NimmtTreffer = False
            Ebenen(1).Vielecke(0).NimmtTreffer = False
            Assert.Equal({"unten", "unten", "unten"}, Treffer())
            ' With hits off on the lower layer too, nothing is hit at all.
            Ebenen(0).NimmtTreffer = False
            Assert.Equal(New Object() {Nothing, Nothing, Nothing}, Treffer())

            ' Ein Kreis mit eigener Größe wird auf seiner ganzen Fläche getroffen
            Dim Kreise As New Kartenebene("Kreise")
            ' A 40 by 40 circle at (60,100) has radius 20, so (75,100) is 15 pixels inside and
            ' (60,125) is 25 pixels outside.
            Kreise.Markierungen.Add(New Markierung(Stelle(Karte, 60, 100), Nadelart.Kreis) With {.Groesse = New Size(40, 40)})
            Karte.Ebenen.Add(Kreise)
            Assert.Same(Kreise.Markierungen(0), Karte.MarkierungAn(New Point(75, 100)))
            Assert.Null(Karte.MarkierungAn(New Point(60, 125)))
        End Using
    End Sub

    <Fact>
    Public Sub KlickUndBewegungLoesenEreignisseAus()
        Dim Karte As Pruefkarte = Nothing
        Using Fenster As Form = NeueKarte(Karte)
            Dim Ablauf As New List(Of String)
            AddHandler Karte.MarkierungGeklickt, Sub(Getroffen, e) Ablauf.Add("MK")
            AddHandler Karte.LinienzugGeklickt, Sub(Getroffen, e) Ablauf.Add("LK")
            AddHandler Karte.VieleckGeklickt, Sub(Getroffen, e) Ablauf.Add("VK")
            AddHandler Karte.MarkierungBetreten, Sub(Getroffen) Ablauf.Add("MB")
            AddHandler Karte.MarkierungVerlassen, Sub(Getroffen) Ablauf.Add("MV")
            AddHandler Karte.LinienzugBetreten, Sub(Getroffen) Ablauf.Add("LB")
            AddHandler Karte.LinienzugVerlassen, Sub(Getroffen) Ablauf.Add("LV")
            AddHandler Karte.VieleckBetreten, Sub(Getroffen) Ablauf.Add("VB")
            AddHandler Karte.VieleckVerlassen, Sub(Getroffen) Ablauf.Add("VV")
            Dim Ebene As New Kartenebene()
            ' The polygon covers almost the whole view, the line runs along row 120 from x 100,
            ' and the marker at (128,128) has its pin at (128,120), so the first click lies on all
            ' three.
            Ebene.Vielecke.Add(New Vieleck({Stelle(Karte, 20, 20), Stelle(Karte, 236, 20), Stelle(Karte, 236, 236), Stelle(Karte, 20, 236)}))
            Ebene.Linienzuege.Add(New Linienzug({Stelle(Karte, 100, 120), Stelle(Karte, 230, 120)}))
            Ebene.Markierungen.Add(New Markierung(Stelle(Karte, 128, 128)))
            Karte.Ebenen.Add(Ebene)

            ' Höchstens ein Klick: Markierung vor Linienzug vor Vieleck
            Karte.Klicke(128, 120)
            Ebene.Markierungen.Clear()
            Karte.Klicke(128, 120)
            Ebene.Linienzuege.Clear()
            Karte.Klicke(128, 120)
            ' After each kind is removed, the same click falls to the next kind, so each click
            ' raises exactly one event.
            Assert.Equal({"MK", "LK", "VK"}, Ablauf)

            ' The new line along row 60 starts at x 150, so only the second move reaches it.
            Ebene.Linienzuege.Add(New Linienzug({Stelle(Karte, 150, 60), Stelle(Karte, 230, 60)}))
            Ebene.Markierungen.Add(New Markierung(Stelle(Karte, 128, 128)))
            Ablauf.Clear()
            Karte.Bewege(40, 200)
            Karte.Bewege(200, 60)
            Karte.Bewege(128, 120)
            Karte.Bewege(250, 250)
            ' Move 1 is inside the polygon only (VB); move 2 is on the line and still inside the
            ' polygon (LB); move 3 on the pin gives VV, MB, LV in that order; move 4 lies outside
            ' the polygon beyond 236 (MV).
            Assert.Equal({"VB", "LB", "VV", "MB", "LV", "MV"}, Ablauf)
        End Using
    End Sub

    ''' <summary>
    ''' Länge des Maßstabsbalkens in Bildpunkten, gemessen an der dunklen Linie der Leiste.
    ''' </summary>
    Private Shared Function Balkenlaenge(Karte As WebTileViewer) As Integer
        ' Counts columns from x 12 until the first one whose pixels on rows 240 and 241 both have
        ' red above 120, then subtracts one.
        Using Aufnahme As Bitmap = DirectCast(Karte.AlsBild(), Bitmap)
            Dim Laenge As Integer = 0
            For X = 12 To Aufnahme.Width - 1
                If Aufnahme.GetPixel(X, 241).R > 120 AndAlso Aufnahme.GetPixel(X, 240).R > 120 Then Exit For
                Laenge += 1
            Next
            Return Laenge - 1
        End Using
    End Function

    <Fact>
    Public Sub LeistenUndGitter()
        Dim Karte As Pruefkarte = Nothing
        Using Fenster As Form = NeueKarte(Karte)
            ' 100 Bildpunkte sind auf Stufe 10 am Äquator 15,3 km, gezeigt werden 10 km
            Assert.InRange(Balkenlaenge(Karte), 64, 66)
            ' Auf Stufe 16 sind es 239 m, gezeigt werden 200 m
            Karte.Zoom = 16
            ' 200 m out of 239 m per 100 pixels is about 84 pixels.
            Assert.InRange(Balkenlaenge(Karte), 83, 85)

            ' Ein Verweis im Quellenvermerk
            DirectCast(Karte.Dienst, ZaehlDienst).Copyright = "Karten von www.example.org"
            Karte.AlsBild().Dispose()
            ' Hovers along row 241 over the right half of the view and reports whether any
            ' position shows the hand cursor.
            Dim Hand = Function()
                           Dim Gefunden As Boolean = False
                           For X = 128 To 255
                               Karte.Bewege(X, 241)
                               If Karte.Cursor = Cursors.Hand Then Gefunden = True
                           Next
                           Return Gefunden
                       End Function
            Assert.True(Hand())
            Karte.Bewege(250, 10)
            ' Away from the attribution the cursor returns to the default.
            Assert.Equal(Cursors.Default, Karte.Cursor)
            Karte.QuellenvermerkAnzeigen = False
            ' With the attribution hidden, no position shows the hand.
            Assert.False(Hand())

            ' Anzeigefeld: leere Zeilen fallen weg
            Dim Zeilenhoehe As Integer
            Using Probe As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(Probe)
                ' The measuring graphics only serve to get the font height; one line is that
                ' height rounded up plus 2.
                Zeilenhoehe = CInt(Math.Ceiling(Karte.Font.GetHeight(g))) + 2
            End Using
            Karte.Anzeigefeld = "Eins" & vbLf & vbLf & "Zwei"
            ' Both checks sample column 240 three pixels into a text line, counted from a top of
            ' 6.
            Assert.True(FarbeAuf(Karte, 240, 6 + 2 * Zeilenhoehe + 3).R > 150)
            Karte.Anzeigefeld = "Eins"
            Assert.True(FarbeAuf(Karte, 240, 6 + Zeilenhoehe + 3).R > 150)
            ' With one line the field ends before the second line, which shows the field grows by
            ' one line height per line.
            Assert.True(Gleicht(Color.Black, FarbeAuf(Karte, 240, 6 + 2 * Zeilenhoehe + 3)))

            ' Kachelgitter: auf Stufe 1 liegt die Kachelgrenze in der Mitte
            Karte.Zoom = 1
            Assert.True(Gleicht(Color.Black, FarbeAuf(Karte, 128, 60)))
            Karte.KachelgitterZeigen = True
            Assert.True(FarbeAuf(Karte, 128, 60).R > 40)
        End Using
    End Sub

    <Fact>
    Public Sub KachelanschriftUnterEinemPunkt()
        Dim Karte As Pruefkarte = Nothing
        Using Fenster As Form = NeueKarte(Karte, 3)
            Karte.Dienst = New UrlKachelProvider(Guid.NewGuid(), "XYZ", MercatorProjektion.Instanz, "{z}/{x}/{y}", 0, 18)
            ' On level 3 there are 8 by 8 tiles; longitude 10 gives (190/360)·8 ≈ 4.2, column 4,
            ' and latitude 10 gives Mercator row about 3.8, row 3.
            Assert.Equal("3/4/3", Karte.KachelanschriftBei(New PunktLatLng(10, 10)))
            Karte.Dienst = New UrlKachelProvider(Guid.NewGuid(), "TMS", MercatorProjektion.Instanz, "{z}/{x}/{y}", 0, 18, "", True)
            ' With the last argument True the rows count from the bottom: 8 − 1 − 3 = 4.
            Assert.Equal("3/4/4", Karte.KachelanschriftBei(New PunktLatLng(10, 10)))
            Karte.Position = New PunktLatLng(-10, -10)
            ' Without an argument the current centre is used; at (−10,−10) the column is about
            ' 3.8, so 3, and the Mercator row about 4.2, so 4, which counted from the bottom is 3.
            Assert.Equal("3/3/3", Karte.KachelanschriftBei())
        End Using
    End Sub

End Class
