' Renders a geographic rectangle into a bitmap of a requested pixel size, built from web map
' tiles. Erzeuge walks the provider's zoom levels from highest to lowest and projects the
' rectangle to pixels at each one. It takes the first zoom whose pixel window fits, and keeps an
' oversized candidate as a fallback. Zeichne converts that window back to coordinates, fetches the
' covering tiles in batches through HoleGruppe and HoleKachel, pastes each tile at its pixel
' offset and rescales the canvas to the target size. The result is a Kartenausschnitt carrying the
' image, its extent, zoom and count of missing tiles.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Kacheln
Imports NORNERIO.Standard.WebTile.Provider
Imports NORNERIO.Standard.WebTile.Projektion

Namespace Karte

    Public NotInheritable Class KartenBild

        ''' <summary>
        ''' When a tile limit is given, drawing gives up after this many misses if no tile has been
        ''' found yet.
        ''' </summary>
        Public Const OhneTrefferAufgeben As Integer = 3
        ''' <summary>
        ''' Batch size: at most this many tiles are fetched in parallel before the next batch is
        ''' started.
        ''' </summary>
        Public Const Gleichzeitig As Integer = 4
        ''' <summary>
        ''' With AufAusschnittZoomen, a window more than this factor larger than the target in
        ''' either dimension is used only if no lower zoom gives a smaller one that fits.
        ''' </summary>
        Public Const HoechstensUeberaufloesung As Integer = 2

        ''' <summary>
        ''' Every member is shared, so the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing when the provider is missing, the size is not positive, or no zoom
        ''' between MinZoom and MaxZoom gives a usable window. HoechstensFehlend of -1 turns off the
        ''' early abort in Zeichne.
        ''' </summary>
        Public Shared Function Erzeuge(ByVal Dienst As WebTileProvider, ByVal Ausschnitt As RechteckLatLng,
                ByVal Breite As Integer, ByVal Hoehe As Integer, Optional ByVal AufAusschnittZoomen As Boolean = False,
                Optional ByVal Verwalter As Kachelverwalter = Nothing, Optional ByVal HoechstensFehlend As Integer = -1) As Kartenausschnitt
            If Dienst Is Nothing Then Return Nothing
            If Breite <= 0 OrElse Hoehe <= 0 Then Return Nothing
            Dim Projektion As Projektion.Projektion = Dienst.Projektion
            ' Stays -1 until an oversized window is remembered; the fallback after the loop runs
            ' only when it was set.
            Dim UeberschussZoom As Integer = -1
            Dim UeberschussObenLinks As New KachelPunkt
            Dim UeberschussUntenRechts As New KachelPunkt
            ' Zooms are tried from highest to lowest. A zoom is skipped when the extent is wider
            ' and also taller than the target in pixels, or, without AufAusschnittZoomen, when it
            ' is wider or taller, since the window is then not enlarged to hold it.
            For Zoom As Integer = Dienst.MaxZoom To Dienst.MinZoom Step -1
                Dim ObenLinks As KachelPunkt = Projektion.NachBildpunkt(Ausschnitt.Oben, Ausschnitt.Links, Zoom)
                Dim UntenRechts As KachelPunkt = Projektion.NachBildpunkt(Ausschnitt.Unten, Ausschnitt.Rechts, Zoom)
                ' Either corner with an X of -10000 makes this zoom unusable, so it is skipped.
                If ObenLinks.X = -10000 OrElse UntenRechts.X = -10000 Then Continue For
                Dim PixelBreite As Long = UntenRechts.X - ObenLinks.X
                Dim PixelHoehe As Long = UntenRechts.Y - ObenLinks.Y
                ' A zero or negative width or height at this zoom cannot be drawn and is skipped.
                If PixelBreite <= 0 OrElse PixelHoehe <= 0 Then Continue For
                If PixelBreite > Breite AndAlso PixelHoehe > Hoehe OrElse
                   Not AufAusschnittZoomen AndAlso (PixelBreite > Breite OrElse PixelHoehe > Hoehe) Then
                    Continue For
                End If
                ' The final window is rebuilt symmetrically around this centre, so the rectangle
                ' stays centred whatever size is chosen.
                Dim Mitte As New KachelPunkt((UntenRechts.X + ObenLinks.X) / 2, (UntenRechts.Y + ObenLinks.Y) / 2)
                ' Without AufAusschnittZoomen the window is exactly the target size, so Zeichne
                ' draws at 1:1 and does not rescale.
                Dim ZielBreite As Long = Breite
                Dim ZielHoehe As Long = Hoehe
                ' The window keeps the target's aspect ratio with a 10-pixel margin. Example: a
                ' target of 400×300 (ratio 1.333) and an extent of 200×250 give 210 wide and 158
                ' high. That is too low, so the height becomes 260 and the width 347, later scaled
                ' up to 400×300.
                If AufAusschnittZoomen Then
                    Dim Seitenverhaeltnis As Double = Breite / Hoehe
                    ZielBreite = PixelBreite + 10
                    ZielHoehe = ZielBreite / Seitenverhaeltnis
                    If ZielBreite < PixelBreite OrElse ZielHoehe < PixelHoehe Then
                        ZielHoehe = PixelHoehe + 10
                        ZielBreite = ZielHoehe * Seitenverhaeltnis
                    End If
                End If
                ObenLinks = New KachelPunkt(Mitte.X - (ZielBreite / 2), Mitte.Y - (ZielHoehe / 2))
                UntenRechts = New KachelPunkt(Mitte.X + (ZielBreite / 2), Mitte.Y + (ZielHoehe / 2))
                ' Example: for a 400-pixel target, a window 900 wide exceeds 800 and is only
                ' remembered. Each lower oversized zoom overwrites it, so the fallback is the
                ' lowest oversized zoom seen.
                If AufAusschnittZoomen AndAlso (ZielBreite > Breite * CLng(HoechstensUeberaufloesung) OrElse ZielHoehe > Hoehe * CLng(HoechstensUeberaufloesung)) Then
                    UeberschussZoom = Zoom
                    UeberschussObenLinks = ObenLinks
                    UeberschussUntenRechts = UntenRechts
                    Continue For
                End If
                ' The first acceptable zoom wins, so the result uses the highest detail that fits.
                Return Zeichne(Dienst, ObenLinks, UntenRechts, Zoom, Breite, Hoehe, Verwalter, HoechstensFehlend)
            Next

            ' Reached only when every zoom was skipped or remembered as oversized.
            If UeberschussZoom >= 0 Then
                Return Zeichne(Dienst, UeberschussObenLinks, UeberschussUntenRechts,
                               UeberschussZoom, Breite, Hoehe, Verwalter, HoechstensFehlend)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Draws the pixel window between ObenLinks and UntenRechts at Zoom, then scales it to
        ''' ZielBreite×ZielHoehe. Returns Nothing for an empty window.
        ''' </summary>
        Private Shared Function Zeichne(ByVal Dienst As WebTileProvider, ByVal ObenLinks As KachelPunkt,
                ByVal UntenRechts As KachelPunkt, ByVal Zoom As Integer, ByVal ZielBreite As Integer,
                ByVal ZielHoehe As Integer, ByVal Verwalter As Kachelverwalter, ByVal HoechstensFehlend As Integer) As Kartenausschnitt
            Dim Projektion As Projektion.Projektion = Dienst.Projektion
            ' Pixel size of the window at this zoom; it differs from the target when Erzeuge
            ' widened the window.
            Dim Breite As Integer = UntenRechts.X - ObenLinks.X
            Dim Hoehe As Integer = UntenRechts.Y - ObenLinks.Y
            If Breite <= 0 OrElse Hoehe <= 0 Then Return Nothing
            Dim LinkesOberes As PunktLatLng = Projektion.NachKoordinate(ObenLinks.X, ObenLinks.Y, Zoom)
            Dim RechtesUnteres As PunktLatLng = Projektion.NachKoordinate(UntenRechts.X, UntenRechts.Y, Zoom)
            ' Geographic extent of the whole window. It can be larger than the requested
            ' rectangle, and it drives both the tile list and the result's Ausdehnung.
            Dim AusdehnungGeo As RechteckLatLng = RechteckLatLng.AusKanten(LinkesOberes.Lng, LinkesOberes.Lat, RechtesUnteres.Lng, RechtesUnteres.Lat)
            ' Only the width of the tile size is read, and it is used for both axes.
            Dim KachelPx As Integer = Projektion.KachelGroesse.Breite
            Dim FehlendeKacheln As Integer = 0
            Dim GefundeneKacheln As Integer = 0
            Dim Bild As New Bitmap(Breite, Hoehe)
            Dim Ergebnis As Kartenausschnitt
            Using g As Graphics = Graphics.FromImage(Bild)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.SmoothingMode = SmoothingMode.HighQuality
                Dim Kacheln As List(Of KachelPunkt) = Projektion.Kachelliste(AusdehnungGeo, Zoom)
                Dim Gruppe As Byte()() = Nothing
                Dim GruppeAb As Integer = 0
                For I As Integer = 0 To Kacheln.Count - 1
                    ' Example: with HoechstensFehlend 5 and the first three tiles missing, the
                    ' loop stops at the fourth tile. All remaining tiles are added, so
                    ' FehlendeKacheln equals the tile count.
                    If HoechstensFehlend >= 0 AndAlso
                       (FehlendeKacheln > HoechstensFehlend OrElse (GefundeneKacheln = 0 AndAlso FehlendeKacheln >= OhneTrefferAufgeben)) Then
                        FehlendeKacheln += Kacheln.Count - I
                        Exit For
                    End If
                    Dim Kachel As KachelPunkt = Kacheln(I)
                    ' A new batch starts once the index passes the current one. With 10 tiles,
                    ' batches start at 0, 4 and 8, and the last one holds 2.
                    If Gruppe Is Nothing OrElse I - GruppeAb >= Gruppe.Length Then
                        Gruppe = HoleGruppe(Dienst, Kacheln, I, Zoom, Verwalter)
                        GruppeAb = I
                    End If
                    Dim KachelDaten As Byte() = Gruppe(I - GruppeAb)
                    If KachelDaten Is Nothing Then
                        FehlendeKacheln += 1
                        Continue For
                    End If
                    ' Undecodable data counts as missing just like an absent tile, and leaves
                    ' GefundeneKacheln at its value.
                    Using Kachelbild As Image = KachelAbruf.AlsBild(KachelDaten)
                        If Kachelbild Is Nothing Then
                            FehlendeKacheln += 1
                            Continue For
                        End If
                        GefundeneKacheln += 1
                        ' Grid index times tile size gives the tile's global pixel origin.
                        ' Subtracting the window origin places it on the canvas, and negative
                        ' offsets clip the edge tiles.
                        Dim X As Long = Kachel.X * KachelPx - ObenLinks.X
                        Dim Y As Long = Kachel.Y * KachelPx - ObenLinks.Y
                        g.DrawImage(Kachelbild, X, Y, KachelPx, KachelPx)
                    End Using
                Next
            End Using

            Ergebnis = New Kartenausschnitt
            Ergebnis.Bild = Bild
            Ergebnis.Ausdehnung = AusdehnungGeo
            Ergebnis.Zoom = Zoom
            Ergebnis.FehlendeKacheln = FehlendeKacheln
            ' Resolution is set only for WMTS projections; with any other projection it stays 0.
            Dim WmtsProjektion As WmtsProjektion = TryCast(Projektion, WmtsProjektion)
            If WmtsProjektion IsNot Nothing Then
                Ergebnis.Aufloesung = WmtsProjektion.Aufloesung(Zoom)
            End If

            ' The drawn canvas is replaced by a copy of the target size, and the original is
            ' disposed, so Ergebnis.Bild always has the requested size.
            If Breite <> ZielBreite OrElse Hoehe <> ZielHoehe Then
                Dim Skaliert As New Bitmap(ZielBreite, ZielHoehe, Bild.PixelFormat)
                Using g2 As Graphics = Graphics.FromImage(Skaliert)
                    g2.CompositingQuality = CompositingQuality.HighQuality
                    g2.SmoothingMode = SmoothingMode.HighQuality
                    g2.InterpolationMode = InterpolationMode.HighQualityBicubic
                    g2.DrawImage(Bild, New Rectangle(0, 0, ZielBreite, ZielHoehe))
                End Using
                Bild.Dispose()
                Ergebnis.Bild = Skaliert
            End If
            Return Ergebnis
        End Function

        Private Shared Function HoleGruppe(ByVal Dienst As WebTileProvider, ByVal Liste As List(Of KachelPunkt),
                ByVal Ab As Integer, ByVal Zoom As Integer, ByVal Verwalter As Kachelverwalter) As Byte()()
            ' The last batch holds whatever is left, so it can be smaller than Gleichzeitig.
            Dim Anzahl As Integer = Math.Min(Gleichzeitig, Liste.Count - Ab)
            Dim Ergebnis As Byte()() = New Byte(Anzahl - 1)() {}
            ' A single remaining tile is fetched on the calling thread.
            If Anzahl = 1 Then
                Ergebnis(0) = HoleKachel(Dienst, Liste(Ab), Zoom, Verwalter)
                Return Ergebnis
            End If
            ' Each iteration writes only its own slot, so the array keeps list order and needs no
            ' lock. Parallel.For returns only after every fetch has finished.
            Parallel.For(0, Anzahl, New ParallelOptions() With {.MaxDegreeOfParallelism = Gleichzeitig},
                Sub(K As Integer)
                    Ergebnis(K) = HoleKachel(Dienst, Liste(Ab + K), Zoom, Verwalter)
                End Sub)
            Return Ergebnis
        End Function

        Private Shared Function HoleKachel(ByVal Dienst As WebTileProvider, ByVal Kachel As KachelPunkt,
                ByVal Zoom As Integer, ByVal Verwalter As Kachelverwalter) As Byte()
            ' With a Verwalter, the fetch is delegated to it together with the provider; otherwise
            ' the provider fetches the tile directly.
            If Verwalter Is Nothing Then Return Dienst.HoleKachel(Kachel, Zoom)
            Return Verwalter.HoleKachel(Dienst, Kachel, Zoom)
        End Function

    End Class

End Namespace
