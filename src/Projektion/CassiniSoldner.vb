' Converts geographic degrees to Cassini-Soldner easting and northing on the given ellipsoid, and
' back, using truncated series in the offset from the central meridian. The constructor measures
' the meridian arc at the origin latitude once. NachMeter adds the arc difference to a series
' term. NachGrad adds the northing offset back onto that arc and turns it into a foot-point
' latitude before it applies the inverse series.
Namespace Projektion
    ''' <summary>
    ''' Abbildung der Längen- und Breitenkreise als rechtwinkliges Netz
    ''' bei transversaler Zylinderabbildung.
    ''' </summary>
    ''' <remarks>
    ''' Die Abbildung ist längentreu entlang des Mittelmeridians. Mit zunehmendem
    ''' Abstand vom Mittelmeridian wachsen die Verzerrungen; innerhalb eines
    ''' Meridianstreifens bleiben sie klein. Siehe auch Meridianbogen.
    ''' </remarks>
    Public NotInheritable Class CassiniSoldner
        Inherits Meterabbildung

        Private ReadOnly _Koerper As Ellipsoid
        Private ReadOnly _Mittelmeridian, _Ostwert, _Nordwert, _BogenAmUrsprung As Double

        ''' <param name="Bezugsbreite">Ursprungsbreite in Grad</param>
        Public Sub New(ByVal Koerper As Ellipsoid, ByVal Bezugsbreite As Double, ByVal Mittelmeridian As Double, ByVal Ostwert As Double, ByVal Nordwert As Double)
            _Koerper = Koerper
            _Mittelmeridian = Mittelmeridian
            _Ostwert = Ostwert
            _Nordwert = Nordwert
            ' Stored once so that both directions measure northings from the origin latitude: a
            ' point at the origin latitude on the central meridian gets Nord exactly equal to
            ' _Nordwert.
            _BogenAmUrsprung = Koerper.Meridianbogen(Bezugsbreite * Math.PI / 180)
        End Sub

        Public Overrides Sub NachMeter(ByVal Lat As Double, ByVal Lng As Double, ByRef Ost As Double, _
                                       ByRef Nord As Double)
            Dim e2 As Double = _Koerper.E2      ' 1. numerische Exzentrizität
            Dim B As Double = (Lat * Math.PI / 180)
            Dim L As Double = ((Lng - _Mittelmeridian) * Math.PI / 180)
            Dim N As Double = _Koerper.A / Math.Sqrt(1 - e2 * (Math.Sin(B) ^ 2))
            Dim W2 As Double = Math.Pow(Math.Tan(B), 2)   ' oft gebraucht
            Dim Ne2 As Double = _Koerper.EStrich2 * (Math.Cos(B) ^ 2)  ' oft gebraucht
            ' s is the longitude offset shortened by cos B; on the central meridian s is 0, so Ost
            ' is _Ostwert and Nord reduces to _Nordwert plus the arc difference.
            Dim s As Double = L * Math.Cos(B)
            Ost = _Ostwert + (N * (s - W2 * (s ^ 3) / 6 - (8 - W2 + 8 * Ne2) * W2 * (s ^ 5) / 120))
            Nord = _Nordwert + (_Koerper.Meridianbogen(B) - _BogenAmUrsprung) + (N * Math.Tan(B) * (((s ^ 2) / 2) + (5 - W2 + 6 * Ne2) * (s ^ 4) / 24))
        End Sub

        Public Overrides Sub NachGrad(ByVal Ost As Double, ByVal Nord As Double, ByRef Lat As Double, _
                                      ByRef Lng As Double)
            Dim e2 As Double = _Koerper.E2      ' 1. numerische Exzentrizität
            Dim Bf As Double = _Koerper.Fusspunktbreite(_BogenAmUrsprung + (Nord - _Nordwert))
            ' Near a pole cos Bf is about zero and the division in the longitude series would blow
            ' up, so the point is placed on the central meridian at the foot-point latitude.
            If Math.Abs(Math.Cos(Bf)) < 0.000000000001 Then
                Lat = Bf * 180 / Math.PI
                Lng = _Mittelmeridian
            Else
                Dim W2 As Double = Math.Pow(Math.Tan(Bf), 2)   ' oft gebraucht
                Dim N As Double = _Koerper.A / Math.Sqrt(1 - e2 * (Math.Sin(Bf) ^ 2))
                Dim R As Double = _Koerper.A * (1 - e2) / ((1 - e2 * (Math.Sin(Bf) ^ 2)) ^ 1.5)
                Dim Yn As Double = (Ost - _Ostwert) / N
                Dim BNh As Double = Bf - (N * Math.Tan(Bf)) / R * (((Yn ^ 2) / 2) - (1 + 3 * W2) * (Yn ^ 4) / 24)
                Dim LNH As Double = (Yn - W2 * (Yn ^ 3) / 3 + (1 + 3 * W2) * W2 * (Yn ^ 5) / 15) / Math.Cos(Bf)
                Lat = (BNh * 180 / Math.PI)
                Lng = (_Mittelmeridian + (LNH * 180 / Math.PI))
            End If
        End Sub
    End Class

End Namespace
