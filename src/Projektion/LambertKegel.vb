Imports System.ComponentModel


Namespace Projektion
    ''' <summary>
    ''' Konforme Kegelprojektion nach Johann Heinrich Lambert.
    ''' </summary>
    ''' <remarks>
    ''' Die Meridiane erscheinen als gerade Linien, die sich in einem Punkt treffen.
    ''' Die Breitenkreise erscheinen als Kreisbogen um diesen Punkt.
    ''' Liegen beide Bezugsbreiten gleich, wird nur eine Bezugsbreite verwendet.
    ''' </remarks>
    Public NotInheritable Class LambertKegel
        Inherits Meterabbildung

        Private ReadOnly _Koerper As Ellipsoid
        Private ReadOnly _Mittelmeridian, _Ostwert, _Nordwert As Double
        Private ReadOnly _n, _F, _RadiusAmUrsprung As Double

        ''' <param name="Bezugsbreite1">die eine Bezugsbreite</param>
        ''' <param name="Bezugsbreite2">die andere Bezugsbreite</param>
        ''' <param name="Ursprungsbreite">Breite des Ursprungs der Nordwerte</param>
        Public Sub New(ByVal Koerper As Ellipsoid, ByVal Bezugsbreite1 As Double, _
                       ByVal Bezugsbreite2 As Double, ByVal Ursprungsbreite As Double, _
                       ByVal Mittelmeridian As Double, ByVal Ostwert As Double, _
                       ByVal Nordwert As Double)
            _Koerper = Koerper
            _Mittelmeridian = Mittelmeridian
            _Ostwert = Ostwert
            _Nordwert = Nordwert

            ' Bezugsbreiten und Ursprungsbreite im Bogenmass
            Dim d1 As Double = Bezugsbreite1 * Math.PI / 180
            Dim d2 As Double = Bezugsbreite2 * Math.PI / 180
            Dim ds As Double = Ursprungsbreite * Math.PI / 180
            ' Mirrored standard parallels such as 30° and -30° sum to zero and the cone flattens
            ' into a cylinder. This is rejected before any cone constant is computed.
            If Math.Abs(d1 + d2) < 1.0E-12 Then Throw New Proj4Ausnahme("Bei +proj=lcc dürfen die beiden Bezugsbreiten nicht spiegelbildlich liegen; der Kegel entartet dann zum Zylinder.", "+proj=lcc")
            Dim m1 As Double = Streckung(d1)
            Dim k1 As Double = Kegelmass(d1)
            ' Equal standard parallels describe a tangent cone whose constant is the sine of that
            ' latitude.
            If Math.Abs(d1 - d2) < 1.0E-12 Then
                ' nur eine Bezugsbreite
                _n = Math.Sin(d1)
            Else
                Dim m2 As Double = Streckung(d2)
                Dim k2 As Double = Kegelmass(d2)
                ' With two standard parallels, n comes from the ratio of the logarithms of m and t
                ' at both latitudes. This keeps the scale true on both parallels.
                _n = (Math.Log(m1) - Math.Log(m2)) / (Math.Log(k1) - Math.Log(k2))
            End If
            ' A zero n would divide by zero in _F and in the 1 / _n of the inverse.
            If _n = 0 Then Throw New Proj4Ausnahme("Bei +proj=lcc ergibt sich kein brauchbarer Kegelbeiwert.", "+proj=lcc")

            ' F is chosen so that the scale along the first standard parallel is 1. Every parallel
            ' radius is then a * F * t^n.
            _F = m1 / (_n * (k1 ^ _n))

            ' Radius des Breitenkreises durch den Ursprung
            Dim k0 As Double = Kegelmass(ds)
            ' Northings are measured from the parallel through the origin. The origin latitude
            ' therefore maps to Nordwert on the central meridian.
            _RadiusAmUrsprung = _Koerper.A * _F * (k0 ^ _n)
        End Sub

        Public Overrides Sub NachMeter(ByVal Lat As Double, ByVal Lng As Double, ByRef Ost As Double, _
                                       ByRef Nord As Double)
            ' Radiant ab hier
            Dim B As Double = Lat * Math.PI / 180
            ' Radius des Breitenkreises
            Dim r As Double = _Koerper.A * _F * (Kegelmass(B) ^ _n)
            ' Winkel des Meridians
            Dim t As Double = _n * Bogenabstand(Lng)
            Ost = _Ostwert + r * Math.Sin(t)
            Nord = _Nordwert + _RadiusAmUrsprung - r * Math.Cos(t)
        End Sub

        Public Overrides Sub NachGrad(ByVal Ost As Double, ByVal Nord As Double, ByRef Lat As Double, _
                                      ByRef Lng As Double)
            ' For a south-facing cone n is negative. The sign flips radius and angle so that Atan2
            ' measures from the apex in the right direction.
            Dim Kegelvorzeichen As Double = Math.Sign(_n)
            ' Abstand zur Kegelspitze
            Dim x As Double = Ost - _Ostwert
            Dim y As Double = _RadiusAmUrsprung - (Nord - _Nordwert)
            Dim r As Double = Kegelvorzeichen * Math.Sqrt((x * x) + (y * y))
            ' Winkel des Meridians
            Dim t As Double = Math.Atan2(Kegelvorzeichen * x, Kegelvorzeichen * y)
            Lng = _Mittelmeridian + t / _n * 180 / Math.PI
            ' A zero radius is the cone apex, which is the pole on the side the cone opens
            ' towards.
            If r = 0 Then
                Lat = Kegelvorzeichen * 90
            Else
                ' Breite aus dem Kegelmass zurückrechnen
                Dim t2 As Double = (r / (_Koerper.A * _F)) ^ (1 / _n)
                Lat = BreiteAusKegelmass(t2) * 180 / Math.PI
            End If
        End Sub

        ''' <summary>Längenabstand zum Mittelmeridian im Bogenmass</summary>
        Private Function Bogenabstand(ByVal Lng As Double) As Double
            ' The difference is wrapped into -180..180. A point just across the antimeridian then
            ' gets a small angle instead of one near 360°.
            Dim d As Double = Lng - _Mittelmeridian
            While d > 180 : d -= 360 : End While
            While d < -180 : d += 360 : End While
            Return d * Math.PI / 180
        End Function

        ' Radius des Breitenkreises auf dem Ellipsoid im Verhältnis zur grossen Halbachse
        Private Function Streckung(ByVal B As Double) As Double
            Return Math.Cos(B) / Math.Sqrt(1 - _Koerper.E2 * Math.Pow(Math.Sin(B), 2))
        End Function

        ' Kegelmass t einer Breite
        Private Function Kegelmass(ByVal B As Double) As Double
            Dim e As Double = _Koerper.E
            Dim t As Double = Math.Sin(B)
            ' This is tan(pi/4 - B/2), corrected for the ellipsoid by the eccentricity term. It is
            ' 1 at the equator and falls to 0 at the north pole.
            Return Math.Tan(Math.PI / 4 - B / 2) / Math.Pow((1 - e * t) / (1 + e * t), e / 2)
        End Function

        ' Breite aus dem Kegelmass, iterativ
        Private Function BreiteAusKegelmass(ByVal t As Double) As Double
            Dim e As Double = _Koerper.E
            ' Startwert als Kugelbreite
            Dim B As Double = (Math.PI / 2) - 2 * Math.Atan(t)
            Dim i As Integer = 1
            ' This fixed-point iteration stops once two steps differ by less than 1e-12 rad. After
            ' 15 steps it returns the last estimate without raising an error.
            Do
                Dim s As Double = Math.Sin(B)
                Dim c As Double = (Math.PI / 2) - 2 * Math.Atan(t * Math.Pow((1 - e * s) / (1 + e * s), e / 2))
                If Math.Abs(c - B) < 1.0E-12 Then Return c
                B = c
                i += 1
            Loop While i <= 15
            Return B
        End Function
    End Class

End Namespace
