Namespace Projektion
    ''' <summary>
    ''' Abbildung von Längen- und Breitenkreisen als Querachsen-Mercatorgitter
    ''' auf ein rechtwinkliges Gitter von Meterwerten; die Abbildung ist winkeltreu.
    ''' </summary>
    ''' <remarks>
    ''' Diese Abbildung liegt UTM und Gauss-Krüger zugrunde. Die Rechnung kommt
    ''' als Reihenentwicklung mit Multiplikationen und Additionen aus.
    ''' Siehe auch Meridianbogen.
    ''' </remarks>
    Public NotInheritable Class QuerachsenMercator
        Inherits Meterabbildung

        Private ReadOnly _Koerper As Ellipsoid
        Private ReadOnly _Massstab As Double
        Private ReadOnly _Mittelmeridian, _Ostwert, _Nordwert As Double

        ''' <summary>
        ''' UTM-Abbildung; Bildfläche von 80° S bis 84° N; GRS 80
        ''' </summary>
        Public Shared Function Utm(ByVal Zone As Integer) As QuerachsenMercator
            ' The central meridian is Zone * 6 - 183 degrees, so zone 32 gives 9°. The scale is
            ' 0.9996, the false easting 500000 m and the false northing 0.
            Return New QuerachsenMercator(Ellipsoid.Grs80, 0.9996, _
                                          (Zone * 6.0R) - 183.0R, 500000, 0)
        End Function

        ''' <summary>
        ''' Gauss-Krüger-Abbildung auf dem Bessel-Ellipsoid, Meridianstreifen von 3°
        ''' </summary>
        Public Shared Function GaussKrueger(ByVal Zone As Integer) As QuerachsenMercator
            ' The central meridian is Zone * 3 degrees and the false easting carries the zone
            ' number in the millions. Zone 4 gives 12° and 4500000 m.
            Return New QuerachsenMercator(Ellipsoid.Bessel1841, 1, _
                                          Zone * 3.0#, _
                                          (Zone * 1000000.0R) + 500000, 0)
        End Function

        Public Sub New(ByVal Koerper As Ellipsoid, ByVal Massstab As Double, ByVal Mittelmeridian As Double, ByVal Ostwert As Double, ByVal Nordwert As Double)
            _Koerper = Koerper
            _Massstab = Massstab
            _Mittelmeridian = Mittelmeridian
            _Ostwert = Ostwert
            _Nordwert = Nordwert
        End Sub

        Public Overrides Sub NachMeter(ByVal Lat As Double, ByVal Lng As Double, ByRef Ost As Double, _
                                       ByRef Nord As Double)
            ' Verkürzungen für häufig gebrauchte Größen
            Dim e2 As Double = _Koerper.E2      ' 1. numerische Exzentrizität
            Dim eS2 As Double = _Koerper.EStrich2  ' 2. numerische Exzentrizität

            ' Radiant ab hier
            Dim B As Double = (Lat * Math.PI / 180)
            ' This is the longitude difference from the central meridian in radians. It is not
            ' wrapped, so the series only stays accurate for points near that meridian.
            Dim L As Double = ((Lng - _Mittelmeridian) * Math.PI / 180)
            ' Hilfsgrößen
            Dim N As Double = _Koerper.A / Math.Sqrt(1 - e2 * (Math.Sin(B) ^ 2))    ' Querkrümmungsradius
            Dim W2 As Double = Math.Pow(Math.Tan(B), 2)  ' durchgehend verwendet
            Dim Qs2 As Double = eS2 * (Math.Cos(B) ^ 2)  ' durchgehend
            Dim Lc As Double = Math.Cos(B) * L
            Dim Bogen As Double = _Koerper.Meridianbogen(B)
            ' Berechnung der Koordinate Y (Ost), X (Nord)
            Ost = _Ostwert + _Massstab * N * (Lc + (1 - W2 + Qs2) * (Lc ^ 3) / 6 + (5 - 18 * W2 + (W2 ^ 2) + 72 * Qs2 - 58 * eS2) * (Lc ^ 5) / 120)
            Nord = _Nordwert + _Massstab * (Bogen + N * Math.Tan(B) * (((Lc ^ 2) / 2) + (5 - W2 + 9 * Qs2 + 4 * (Qs2 ^ 2)) * (Lc ^ 4) / 24 + (61 - 58 * W2 + (W2 ^ 2) + 600 * Qs2 - 330 * eS2) * (Lc ^ 6) / 720))
        End Sub

        Public Overrides Sub NachGrad(ByVal Ost As Double, ByVal Nord As Double, ByRef Lat As Double, _
                                      ByRef Lng As Double)
            ' Verkürzungen für häufig gebrauchte Größen
            Dim e2 As Double = _Koerper.E2      ' 1. numerische Exzentrizität
            Dim eS2 As Double = _Koerper.EStrich2   ' 2. numerische Exzentrizität

            ' erst wird die Fußpunktbreite ermittelt
            Dim m As Double = (Nord - _Nordwert) / _Massstab
            Dim Bf As Double = _Koerper.Fusspunktbreite(m)

            ' jetzt durchgehend die Fußpunktbreite, daher der Index f
            Dim Qsf2 As Double = eS2 * (Math.Cos(Bf) ^ 2)
            Dim Wf2 As Double = Math.Pow(Math.Tan(Bf), 2)
            Dim Nf As Double = _Koerper.A / Math.Sqrt(1 - e2 * (Math.Sin(Bf) ^ 2))   ' Querkrümmungsradius
            Dim Rf As Double = _Koerper.A * (1 - e2) / ((1 - e2 * (Math.Sin(Bf) ^ 2)) ^ 1.5) ' Meridiankrümmungsradius
            ' This is the easting offset measured in scaled transverse radii. The inverse series
            ' is a power series in this value.
            Dim YN As Double = (Ost - _Ostwert) / (Nf * _Massstab)

            ' Breite und Länge im Bogenmass
            Dim BNH As Double = Bf - (Nf * Math.Tan(Bf)) / Rf * ((YN ^ 2) / 2 - (5 + 3 * Wf2 + 10 * Qsf2 - 4 * (Qsf2 ^ 2) - 9 * eS2) * (YN ^ 4) / 24 + (61 + 90 * Wf2 + 298 * Qsf2 + 45 * (Wf2 ^ 2) - 252 * eS2 - 3 * (Qsf2 ^ 2)) * (YN ^ 6) / 720)
            ' The longitude series is divided by cos(Bf). This turns a distance along the parallel
            ' back into a longitude difference.
            Dim LNH As Double = (YN - (1 + 2 * Wf2 + Qsf2) * (YN ^ 3) / 6 + (5 - 2 * Qsf2 + 28 * Wf2 - 3 * (Qsf2 ^ 2) + 8 * eS2 + 24 * (Wf2 ^ 2)) * (YN ^ 5) / 120) / Math.Cos(Bf)

            ' Radiant in Grad umrechnen
            Lat = (BNH * 180 / Math.PI)
            Lng = (_Mittelmeridian + (LNH * 180 / Math.PI))
        End Sub
    End Class

End Namespace
