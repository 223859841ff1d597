' Turns WGS 84 degrees into global pixel coordinates of the spherical web Mercator tile pyramid,
' and back. NachBildpunkt clamps the input and takes fractions 0..1 of world width and height,
' measured from west and from north. It scales them by the pixel grid that BildpunktRaster gives
' for the zoom level, and NachKoordinate undoes these steps. KachelRaster gives 2^Zoom tiles per
' side.
Namespace Projektion
    ''' <summary>
    ''' Die globale Web-Kartenprojektion auf die Kugel, eingebürgert durch
    ''' Google Maps: Kugel, global, Kachelsystem mit Kacheln von 256 Punkten.
    ''' </summary>
    Public NotInheritable Class MercatorProjektion
        Inherits Projektion

        ''' <summary>
        ''' Latitude is clamped to these limits so that sin never reaches ±1 and the logarithm in
        ''' the northing stays finite.
        ''' </summary>
        Private Const MinBreite As Double = -85.05112878R, _
                      MaxBreite As Double = 85.05112878R, _
                      MinLaenge As Double = -180, _
                      MaxLaenge As Double = 180
        Private ReadOnly _KachelGroesse As New Geometrie.KachelGroesse(256L, 256L)
        Public Shared ReadOnly Instanz As New MercatorProjektion

        Public Overrides ReadOnly Property KachelGroesse() As Geometrie.KachelGroesse
            Get
                Return _KachelGroesse
            End Get
        End Property

        Public Overrides ReadOnly Property Gueltig() As Geometrie.RechteckLatLng
            Get
                Return Geometrie.RechteckLatLng.AusKanten(MinLaenge, MaxBreite, MaxLaenge, MinBreite)
            End Get
        End Property

        Public Overrides Function NachBildpunkt(ByVal Lat As Double, ByVal Lng As Double, ByVal Zoom As Integer) As Geometrie.KachelPunkt
            ' auf den gültigen Bereich begrenzen
            Dim b2 As Double = Projektion.Begrenze(Lat, MinBreite, MaxBreite)
            Dim l2 As Double = Projektion.Begrenze(Lng, MinLaenge, MaxLaenge)

            ' Anteile 0..1 der Weltbreite und Welthöhe, von Westen und von Norden
            Dim q As Double = (l2 + 180) / 360
            Dim y As Double = Math.Sin(b2 * Math.PI / 180)
            ' Example: Lat 0 gives y 0 and b 0.5, the middle row; northern latitudes give b below
            ' 0.5.
            Dim b As Double = 0.5 - Math.Log((1 + y) / (1 - y)) / (4 * Math.PI)
            ' Bildpunkte der Zoomstufe
            Dim d As Geometrie.KachelGroesse = BildpunktRaster(Zoom)
            ' Adding 0.5 before Floor rounds to the nearest pixel; Lng 180 gives q 1 and so the
            ' value Breite, one past the last pixel index.
            Return New Geometrie.KachelPunkt(CLng(Math.Floor(Projektion.Begrenze(q, 0, 1) * d.Breite + 0.5)), _
                                      CLng(Math.Floor(Projektion.Begrenze(b, 0, 1) * d.Hoehe + 0.5)))
        End Function

        Public Overrides Function NachKoordinate(ByVal X As Long, ByVal Y As Long, ByVal Zoom As Integer) As Geometrie.PunktLatLng
            Dim Bild As Geometrie.KachelGroesse = BildpunktRaster(Zoom)
            Dim q As Double = Begrenze(X, 0L, Bild.Breite - 1L) / Bild.Breite - 0.5
            Dim b As Double = 0.5 - Begrenze(Y, 0L, Bild.Hoehe - 1L) / Bild.Hoehe
            Dim l As Double = 360 * q
            ' Inverse of the northing formula: b 0 gives Math.Atan(1), which is π/4, and so
            ' latitude 0.
            Dim c As Double = 90 - 360 * Math.Atan(Math.Exp(-b * 2 * Math.PI)) / Math.PI
            Return New Geometrie.PunktLatLng(c, l)
        End Function

        ''' <summary>Anzahl der Kacheln je Richtung in der Zoomstufe: 2 hoch Zoom.</summary>
        Public Overrides Function KachelRaster(ByVal Zoom As Integer) As Geometrie.KachelGroesse
            ' Example: Zoom 3 gives a grid of 8 by 8 tiles.
            Dim d As Long = CLng(Math.Pow(2, Zoom))
            Return New Geometrie.KachelGroesse(d, d)
        End Function

        ' Begrenzt einen Wert auf den Bereich Min..Max
        Private Overloads Shared Function Begrenze(ByVal Wert As Long, ByVal Min As Long, ByVal Max As Long) As Long
            If Wert < Min Then Return Min
            If Wert > Max Then Return Max
            Return Wert
        End Function
    End Class

End Namespace
