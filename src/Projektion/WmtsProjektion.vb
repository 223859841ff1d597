' Converts WGS 84 degrees to pixel coordinates of a WMTS tile matrix set, and back. Going forward,
' an optional Datumswechsel moves the point from WGS 84 to the target ellipsoid, and the
' Meterabbildung projects it to map units. The offset from the top-left origin is then divided by
' the resolution of the zoom level, and NachKoordinate runs these steps in reverse order.
' Resolution comes from the level's scale denominator, the pixel size and the map unit, and zooms
' beyond the configured arrays fall back to the last entry.
Imports NORNERIO.Standard.WebTile.Geometrie

Namespace Projektion
    ''' <summary>
    ''' Projektion für Kachelsätze nach WMTS mit beliebiger Meterabbildung,
    ''' Datumswechsel und Massstabsreihe je Zoomstufe.
    ''' </summary>
    Public NotInheritable Class WmtsProjektion
        Inherits Projektion

        ''' <summary>
        ''' Pixel size in meters as used by WMTS, so a scale denominator times this value gives
        ''' meters per pixel.
        ''' </summary>
        Private Const BildpunktGroesse As Double = 0.00028
        Private ReadOnly _Abbildung As Meterabbildung
        Private ReadOnly _Wechsel As Datumswechsel
        Private ReadOnly _Ziel As Ellipsoid, _UrsprungX, _UrsprungY As Double
        Private ReadOnly _Massstaebe() As Double     ' Massstabszahlen je Zoomstufe
        Private ReadOnly _Raster() As KachelGroesse  ' Kachelraster je Zoomstufe
        Private ReadOnly _KachelGroesse As KachelGroesse
        Private ReadOnly _Gueltig As RechteckLatLng
        ''' <summary>
        ''' Stays empty unless the instance was made by AusProj4.
        ''' </summary>
        Private _Proj4 As String = ""

        ''' <summary>
        ''' The scale and raster arrays are stored as given, not copied, and the Massstaebe and
        ''' Raster properties hand out those same arrays.
        ''' </summary>
        Public Sub New(Abbildung As Meterabbildung, Wechsel As Datumswechsel, Ziel As Ellipsoid,
                       UrsprungX As Double, UrsprungY As Double,
                       Massstaebe() As Double, Raster() As KachelGroesse,
                       Gueltig As RechteckLatLng,
                       Optional Kachelkante As Integer = 256)
            Me._Abbildung = Abbildung
            Me._Wechsel = Wechsel
            Me._Ziel = Ziel
            Me._UrsprungX = UrsprungX
            Me._UrsprungY = UrsprungY
            Me._Massstaebe = Massstaebe
            Me._Raster = Raster
            Me._Gueltig = Gueltig
            Me._KachelGroesse = New KachelGroesse(Kachelkante, Kachelkante)
        End Sub

        ''' <summary>
        ''' Erzeugt eine WMTS-Projektion aus einer Proj4-Zeichenfolge.
        ''' </summary>
        Public Shared Function AusProj4(Proj4 As String,
                                        UrsprungX As Double, UrsprungY As Double,
                                        Massstaebe() As Double, Raster() As KachelGroesse,
                                        Gueltig As RechteckLatLng,
                                        Optional Kachelkante As Integer = 256) As WmtsProjektion
            Dim Leser As New Proj4Leser(Proj4)
            Dim Ergebnis As New WmtsProjektion(Leser.AlsAbbildung(), Leser.AlsDatumswechsel(),
                                               Leser.AlsEllipsoid(),
                                               UrsprungX, UrsprungY,
                                               Massstaebe, Raster,
                                               Gueltig,
                                               Kachelkante)
            ' Set afterwards because the constructor takes no proj4 string.
            Ergebnis._Proj4 = Proj4
            Return Ergebnis
        End Function

        Public ReadOnly Property Proj4() As String
            Get
                Return _Proj4
            End Get
        End Property

        ''' <summary>Ob die Abbildung nicht in Metern rechnet.</summary>
        Public ReadOnly Property IstGradnetz() As Boolean
            Get
                ' False without an abbildung; for GradDurchreichung, whose unit is 111319.49… m
                ' per degree, it is True.
                Return _Abbildung IsNot Nothing _
                   AndAlso _Abbildung.MeterJeEinheit <> 1
            End Get
        End Property

        Public ReadOnly Property Massstaebe() As Double()
            Get
                Return _Massstaebe
            End Get
        End Property

        ''' <summary>Kachelraster je Zoomstufe.</summary>
        Public ReadOnly Property Raster() As KachelGroesse()
            Get
                Return _Raster
            End Get
        End Property

        Public Overrides ReadOnly Property KachelGroesse() As KachelGroesse
            Get
                Return _KachelGroesse
            End Get
        End Property

        Public Overrides ReadOnly Property Gueltig() As RechteckLatLng
            Get
                Return _Gueltig
            End Get
        End Property

        Public ReadOnly Property MaxZoom As Integer
            Get
                ' An empty scale array gives -1.
                Return _Massstaebe.Length - 1
            End Get
        End Property

        Public ReadOnly Property HoechsteRasterstufe As Integer
            Get
                Return _Raster.Length - 1
            End Get
        End Property

        Public ReadOnly Property UrsprungX As Double
            Get
                Return _UrsprungX
            End Get
        End Property

        Public ReadOnly Property UrsprungY As Double
            Get
                Return _UrsprungY
            End Get
        End Property

        ''' <summary>Holt das Rechteck der Kachel in Meterwerten.</summary>
        Public Sub MeterRechteck(Kachel As KachelPunkt, Zoom As Integer,
                                 ByRef Links As Double, ByRef Unten As Double,
                                 ByRef Rechts As Double, ByRef Oben As Double)
            ' Example for an abbildung in meters: scale denominator 1000 gives 0.28 m per pixel,
            ' and with 256-pixel tiles the tile edge is 71.68 m.
            Dim Kante As Double = Aufloesung(Zoom) * _KachelGroesse.Breite
            Links = _UrsprungX + (Kachel.X * Kante)
            Rechts = Links + Kante
            ' Tile rows count downward from UrsprungY, so the top edge is found by subtraction.
            Oben = _UrsprungY - (Kachel.Y * Kante)
            Unten = Oben - Kante
        End Sub

        Public Function Aufloesung(Zoom As Integer) As Double
            ' 0 marks an unusable zoom; NachBildpunkt and NachKoordinate check for it and return
            ' their empty results.
            If Zoom < 0 OrElse _Massstaebe.Length = 0 Then Return 0
            Dim Faktor As Double = _Abbildung.MeterJeEinheit  ' Meter je Einheit der Abbildung
            If Faktor <= 0 Then Faktor = 1
            ' Dividing by the meters per unit expresses the resolution in map units, for example
            ' degrees per pixel for a degree-based abbildung.
            Return _Massstaebe(StufeImMassstab(Zoom)) * BildpunktGroesse / Faktor
        End Function

        Private Function StufeImRaster(Zoom As Integer) As Integer
            ' Without raster entries the zoom passes through unchanged, and only the scale clamp
            ' in StufeImMassstab limits it; otherwise zooms beyond the raster use its last level.
            If _Raster.Length = 0 Then Return Zoom
            If Zoom >= _Raster.Length Then Return _Raster.Length - 1
            Return Zoom
        End Function

        Private Function StufeImMassstab(Zoom As Integer) As Integer
            Dim Ergebnis As Integer = StufeImRaster(Zoom)
            ' Second clamp, because the scale array may be shorter than the raster array.
            If Ergebnis >= _Massstaebe.Length Then Return _Massstaebe.Length - 1
            Return Ergebnis
        End Function

        Public Overrides Function NachBildpunkt(Lat As Double, Lng As Double, Zoom As Integer) As KachelPunkt
            ' Datumswechsel, danach Abbildung in Meter und Verschiebung zum Ursprung
            If Double.IsNaN(Lat) OrElse Double.IsNaN(Lng) Then Return New KachelPunkt(-10000, -10000)
            Dim Breite As Double = Lat
            Dim Laenge As Double = Lng
            ' Without a Datumswechsel the degrees go to the abbildung unchanged.
            If _Wechsel IsNot Nothing Then _Wechsel.Rechne(Lat, Lng,
                                                          Ellipsoid.Wgs84, _Ziel,
                                                          Breite, Laenge)
            Dim Ost As Double, Nord As Double
            Me._Abbildung.NachMeter(Breite, Laenge, Ost, Nord)

            Dim EinheitenJeBildpunkt As Double = Aufloesung(Zoom)
            If EinheitenJeBildpunkt = 0 Then Return New KachelPunkt(-10000, -10000)
            ' Floor assigns each point to the pixel whose top-left corner precedes it; points left
            ' of or above the origin get negative indices.
            Return New KachelPunkt(CLng(Math.Floor((Ost - _UrsprungX) / EinheitenJeBildpunkt)),
                                   CLng(Math.Floor((_UrsprungY - Nord) / EinheitenJeBildpunkt)))
        End Function

        ''' <summary>
        ''' Rechnet einen Bildpunkt zurück in Grad (WGS 84).
        ''' </summary>
        Public Overrides Function NachKoordinate(X As Long, Y As Long, Zoom As Integer) As PunktLatLng
            ' Ursprung zurückverschieben, danach Abbildung zurück in Grad,
            ' danach Datumswechsel
            Dim EinheitenJeBildpunkt As Double = Aufloesung(Zoom)
            If EinheitenJeBildpunkt = 0 Then Return PunktLatLng.Leer
            ' This yields the top-left corner of the pixel, so a round trip through NachBildpunkt
            ' returns that corner, not the original point.
            Dim Ost As Double = (X * EinheitenJeBildpunkt) + _UrsprungX
            Dim Nord As Double = _UrsprungY - (Y * EinheitenJeBildpunkt)
            Dim Breite As Double, Laenge As Double
            Me._Abbildung.NachGrad(Ost, Nord, Breite, Laenge)
            If _Wechsel IsNot Nothing Then
                Dim b As Double, l As Double
                ' Reverse of the forward shift: from the target ellipsoid back to WGS 84.
                _Wechsel.RechneZurueck(Breite, Laenge,
                                       _Ziel, Ellipsoid.Wgs84,
                                       b, l)
                Breite = b : Laenge = l
            End If
            Return New PunktLatLng(Breite, Laenge)
        End Function

        Public Overrides Function KachelRaster(Zoom As Integer) As KachelGroesse
            ' Negative zooms and an empty raster give KachelGroesse.Leer.
            If Zoom < 0 OrElse _Raster.Length = 0 Then Return KachelGroesse.Leer
            Return _Raster(StufeImRaster(Zoom))
        End Function
    End Class

End Namespace
