Imports NORNERIO.Standard.WebTile.Geometrie

Namespace Projektion

    ''' <summary>
    ''' Subclasses supply tile size, valid area, the lat/lng-to-pixel mapping and its inverse, and
    ''' the tile grid per zoom; all tile arithmetic here builds on those.
    ''' </summary>
    Public MustInherit Class Projektion

        Public MustOverride ReadOnly Property KachelGroesse As KachelGroesse
        Public MustOverride ReadOnly Property Gueltig As RechteckLatLng


        ' Ein Bildpunkt enthält die Parameter X und Y. Die Bildschirmposition einer Kachel ergibt sich aus
        ' X * Kachelbreite - offsetX und Y * Kachelhöhe - offsetY, mit Kachelbreite und Kachelhöhe als Größe.
        ' offsetY und offsetX sind dann die Bildschirmkoordinaten der oberen linken Ecke des sichtbaren Bereiches der Karte, in Bildpunkten.

        ' Ein X/Y-Bildpunkt je Zoomfaktor. Python-Referenz: ll_to_ktw_pos.
        Public MustOverride Function NachBildpunkt(Lat As Double, Lng As Double, Zoom As Integer) As KachelPunkt

        Public Function NachKachel(Bildpunkt As KachelPunkt) As KachelPunkt
            Dim kachelBreite As Long = KachelGroesse.Breite
            If kachelBreite <= 0 Then
                Return New KachelPunkt(0, 0)
            End If
            ' Floor rounds negative positions down: pixel -1 with width 256 gives tile -1, not 0.
            Return New KachelPunkt(CLng(Math.Floor(Bildpunkt.X / kachelBreite)), CLng(Math.Floor(Bildpunkt.Y / KachelGroesse.Hoehe)))
        End Function

        ' Für Bildpunkt die praktische Vorgabe als PunktLatLng. Die angesprochene Funktion ist die rohe.
        Public Function NachBildpunkt(Punkt As PunktLatLng, Zoom As Integer) As KachelPunkt
            Return NachBildpunkt(Punkt.Lat, Punkt.Lng, Zoom)
        End Function

        ' Errechnet aus einer Bildpunkt-Position die Kachel-Nummer
        Public Function BildpunktZuKachel(Punkt As KachelPunkt) As KachelPunkt
            ' Integer division truncates toward zero, so pixel -1 gives tile 0 here; Breite and
            ' Hoehe must be non-zero.
            Return New KachelPunkt(Punkt.X \ KachelGroesse.Breite, Punkt.Y \ KachelGroesse.Hoehe)
        End Function

        ' Errechnet aus Kachel-Nummer die Bildpunkt-Position
        Public Function KachelZuBildpunkt(Kachel As KachelPunkt) As KachelPunkt
            ' Top-left pixel of the tile, e.g. tile 3 with width 256 starts at pixel 768.
            Return New KachelPunkt(Kachel.X * KachelGroesse.Breite, Kachel.Y * KachelGroesse.Hoehe)
        End Function

        Public Function BildpunktRaster(Zoom As Integer) As KachelGroesse
            Dim raster As KachelGroesse = KachelRaster(Zoom)
            ' Example: 4 x 4 tiles of 256 pixels give 1024 x 1024.
            Return New KachelGroesse(raster.Breite * KachelGroesse.Breite, raster.Hoehe * KachelGroesse.Hoehe)
        End Function

        ' Die WGS84-Koordinaten zurück liefern. Python-Referenz: tms_to_wgs84
        Public MustOverride Function NachKoordinate(X As Long, Y As Long, Zoom As Integer) As PunktLatLng

        ' Anzahl der Kacheln in Nord-Süd- und Ost-West-Richtung je Zoom-Faktor.
        Public MustOverride Function KachelRaster(Zoom As Integer) As KachelGroesse

        ' Erstellt die Liste aller Kacheln von der oberen linken bis zur unteren rechten Ecke des Bereiches.
        Public Function Kachelliste(Bereich As RechteckLatLng, Zoom As Integer) As List(Of KachelPunkt)
            Dim liste As New List(Of KachelPunkt)
            Dim oberesLinkesKachelEck As KachelPunkt = BildpunktZuKachel(NachBildpunkt(Bereich.Oben, Bereich.Links, Zoom))
            Dim unteresRechtesKachelEck As KachelPunkt = BildpunktZuKachel(NachBildpunkt(Bereich.Unten, Bereich.Rechts, Zoom))
            ' The east and south edge of the raster is the end of the last tile, not a tile of
            ' its own; as in the viewer, a raster size of 0 means no limit.
            Dim raster As KachelGroesse = KachelRaster(Zoom)
            If raster.Breite > 0 Then unteresRechtesKachelEck.X = Math.Min(unteresRechtesKachelEck.X, raster.Breite - 1)
            If raster.Hoehe > 0 Then unteresRechtesKachelEck.Y = Math.Min(unteresRechtesKachelEck.Y, raster.Hoehe - 1)

            ' Both ends inclusive, row by row; if the lower-right tile lies left of or above the
            ' upper-left one, the list is empty. The area is not clipped to Gueltig.
            For mittlereKachelVert As Long = oberesLinkesKachelEck.Y To unteresRechtesKachelEck.Y
                For mittlereKachelHori As Long = oberesLinkesKachelEck.X To unteresRechtesKachelEck.X
                    liste.Add(New KachelPunkt(mittlereKachelHori, mittlereKachelVert))
                Next
            Next
            Return liste
        End Function

        Protected Shared Function Begrenze(Wert As Double, Min As Double, Max As Double) As Double
            If Wert < Min Then Return Min
            If Wert > Max Then Return Max
            Return Wert
        End Function

    End Class

End Namespace
