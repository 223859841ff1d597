' Maps degrees to an equal-area cylindrical grid on the given ellipsoid, and back. The constructor
' turns the standard parallel into _Faktor. Easting is stretched and northing shrunk by that same
' factor so that areas stay equal, and the inverse undoes both steps, using BreiteAusFlaechenmass
' for the latitude.
Namespace Projektion
    ''' <summary>
    ''' Direkte flächentreue Zylinderprojektion.
    ''' </summary>
    Public NotInheritable Class ZylinderFlaechentreu
        Inherits Meterabbildung

        Private ReadOnly _Koerper As Ellipsoid
        Private ReadOnly _Mittelmeridian, _Ostwert, _Nordwert, _Faktor As Double

        Public Sub New(ByVal Koerper As Ellipsoid, ByVal Bezugsbreite As Double, _
                       ByVal Mittelmeridian As Double, ByVal Ostwert As Double, _
                       ByVal Nordwert As Double)
            _Koerper = Koerper
            _Mittelmeridian = Mittelmeridian
            _Ostwert = Ostwert
            _Nordwert = Nordwert
            Dim b As Double = Bezugsbreite * Math.PI / 180
            ' Radius of the standard parallel relative to A; at Bezugsbreite 0 it is 1, so easting
            ' is A times the longitude offset in radians.
            _Faktor = Math.Cos(b) / Math.Sqrt(1 - Koerper.E2 * Math.Pow(Math.Sin(b), 2))
            ' Both directions divide by _Faktor, so it must be positive; on the pole the cosine
            ' leaves only a rounding remainder above zero.
            If _Faktor <= 0 OrElse Math.Abs(Bezugsbreite) >= 90 Then Throw New Proj4Ausnahme("Der längentreue Breitenkreis darf nicht auf dem Pol liegen.", "+proj=cea +lat_ts=" & Bezugsbreite.ToString(System.Globalization.CultureInfo.InvariantCulture))
        End Sub

        Public Overrides Sub NachMeter(ByVal Lat As Double, ByVal Lng As Double, ByRef Ost As Double, _
                                       ByRef Nord As Double)
            Dim l As Double = (Lng - _Mittelmeridian) * Math.PI / 180
            Ost = _Ostwert + (_Koerper.A * _Faktor * l)
            Nord = _Nordwert + (_Koerper.A * _Koerper.Flaechenmass(Lat * Math.PI / 180) / (2 * _Faktor))
        End Sub

        Public Overrides Sub NachGrad(ByVal Ost As Double, ByVal Nord As Double, ByRef Lat As Double, _
                                      ByRef Lng As Double)
            ' Solves the northing formula of NachMeter for the area measure before turning it into
            ' a latitude.
            Dim a As Double = 2 * (Nord - _Nordwert) * _Faktor / _Koerper.A
            Lat = _Koerper.BreiteAusFlaechenmass(a) * 180 / Math.PI
            Lng = _Mittelmeridian + ((Ost - _Ostwert) / (_Koerper.A * _Faktor) * 180 / Math.PI)
        End Sub
    End Class

End Namespace
