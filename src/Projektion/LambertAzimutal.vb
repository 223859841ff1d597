' Maps geographic degrees to Lambert azimuthal equal-area easting and northing on the given
' ellipsoid, and back, through the authalic latitude, so that spherical formulas on the equal-area
' sphere of radius _Rq apply. The constructor decides once whether the origin is a pole and
' prepares _Beta0 and _D. Both directions then branch on _AmPol into the polar or the oblique
' form. Points without an image, and coordinates outside the image, raise Proj4Ausnahme.
Namespace Projektion
    ''' <summary>
    ''' Azimutale flächentreue Projektion nach Johann Heinrich Lambert.
    ''' </summary>
    ''' <remarks>
    ''' Die Abbildung wird über die authalische Breite gerechnet. Liegt der Ursprung
    ''' an einem Pol, wird die polständige Form verwendet, sonst die schiefachsige.
    ''' </remarks>
    Public NotInheritable Class LambertAzimutal
        Inherits Meterabbildung

        Private ReadOnly _Koerper As Ellipsoid
        Private ReadOnly _Mittelmeridian, _Ostwert, _Nordwert As Double
        Private ReadOnly _qp As Double  ' Flächenmass am Pol
        Private ReadOnly _Rq As Double  ' Radius der flächengleichen Kugel

        ' authalische Ursprungsbreite und Korrekturfaktor
        Private ReadOnly _Beta0, _D As Double

        ' Ursprung an einem Pol
        Private ReadOnly _AmPol As Boolean
        Private ReadOnly _Polrichtung As Double  ' +1 Nordpol, -1 Südpol
        Public Sub New(Koerper As Ellipsoid, Ursprungsbreite As Double, Mittelmeridian As Double, Ostwert As Double, Nordwert As Double)
            Me._Koerper = Koerper
            Me._Mittelmeridian = Mittelmeridian
            Me._Ostwert = Ostwert
            Me._Nordwert = Nordwert
            Dim B As Double = Ursprungsbreite * Math.PI / 180
            _qp = Koerper.FlaechenmassAmPol
            _Rq = Koerper.A * Math.Sqrt(_qp / 2)
            ' Pole test with a tolerance of 1e-9 radians, so an origin latitude of 90 or -90
            ' degrees selects the polar form.
            _AmPol = Math.Abs(Math.Abs(B) - (Math.PI / 2)) < 0.000000001  ' 1.0E-09
            ' Vorzeichen
            _Polrichtung = If(B < 0, -1.0, 1.0)
            If _AmPol Then
                _Beta0 = _Polrichtung * Math.PI / 2
                _D = 1
            Else
                _Beta0 = Math.Asin(Koerper.Flaechenmass(B) / _qp)
                Dim q As Double = Math.Cos(B) / Math.Sqrt(1 - Koerper.E2 * Math.Pow(Math.Sin(B), 2))
                ' Easting is multiplied and northing divided by _D, so the product of both scales
                ' stays 1 and areas are kept.
                _D = Koerper.A * q / (_Rq * Math.Cos(_Beta0))
            End If
        End Sub

        Public Overrides Sub NachMeter(ByVal Lat As Double, ByVal Lng As Double, ByRef Ost As Double, _
                                       ByRef Nord As Double)
            Dim beta1 As Double = Lat * Math.PI / 180
            Dim Laengenabstand As Double = Bogenabstand(Lng)
            Dim m1 As Double = _Koerper.Flaechenmass(beta1)
            If _AmPol Then
                ' polständige Form
                Dim x2 As Double = (_qp - _Polrichtung * m1)
                ' Rounding can leave the difference slightly below zero at the pole itself;
                ' clamping keeps Math.Sqrt from returning NaN.
                If x2 < 0 Then x2 = 0
                Dim r As Double = _Koerper.A * Math.Sqrt(x2)
                Ost = _Ostwert + r * Math.Sin(Laengenabstand)
                ' From the north pole the central meridian runs downward on the map (Nord
                ' decreases), and from the south pole upward, hence the sign factor.
                Nord = _Nordwert - _Polrichtung * r * Math.Cos(Laengenabstand)
            Else
                ' authalische Breite
                Dim beta2 As Double = Math.Asin(Math.Max(-1, Math.Min(1, (m1 / _qp))))
                ' cosz equals 1 plus the cosine of the angular distance on the sphere: 2 at the
                ' origin itself, 0 at its antipode.
                Dim cosz As Double = 1 + Math.Sin(_Beta0) * Math.Sin(beta2) + Math.Cos(_Beta0) * Math.Cos(beta2) * Math.Cos(Laengenabstand)
                ' der Gegenpunkt des Ursprungs hat kein Bild
                If cosz <= 0 Then Throw New Proj4Ausnahme("Der Punkt liegt dem Ursprung der Abbildung genau gegenüber und hat dort kein Bild.", "+proj=laea")
                Dim r As Double = _Rq * Math.Sqrt(2 / cosz)
                ' At the origin beta2 equals _Beta0 and the longitude offset is 0, so both the
                ' sine and the bracket vanish and the point lands on (_Ostwert, _Nordwert).
                Ost = _Ostwert + r * _D * Math.Cos(beta2) * Math.Sin(Laengenabstand)
                Nord = _Nordwert + r / _D * (Math.Cos(_Beta0) * Math.Sin(beta2) - Math.Sin(_Beta0) * Math.Cos(beta2) * Math.Cos(Laengenabstand))
            End If
        End Sub

        Public Overrides Sub NachGrad(ByVal Ost As Double, ByVal Nord As Double, ByRef Lat As Double, _
                                      ByRef Lng As Double)
            Dim xs As Double = Ost - _Ostwert
            Dim ys As Double = Nord - _Nordwert
            If _AmPol Then
                ' polständige Form
                Dim p As Double = Math.Sqrt(xs * xs + ys * ys)   ' Abstand vom Pol
                ' At the pole the direction is undefined, so the central meridian is returned.
                If p = 0.0 Then
                    Lat = _Polrichtung * 90
                    Lng = _Mittelmeridian
                Else
                    ' Solves p = A·sqrt(_qp − _Polrichtung·m1) from the polar forward branch for
                    ' the area measure m1.
                    Dim m1 As Double = _Polrichtung * (_qp - (p * p / (_Koerper.A * _Koerper.A)))
                    Lat = _Koerper.BreiteAusFlaechenmass(m1) * 180 / Math.PI
                    Lng = _Mittelmeridian + Math.Atan2(xs, -_Polrichtung * ys) * 180 / Math.PI
                End If
            Else
                ' schiefachsige Form
                Dim m2 As Double = Math.Sqrt((xs / _D) ^ 2 + (_D * ys) ^ 2)
                ' Zero distance is the origin itself; its latitude is rebuilt from the authalic
                ' origin latitude.
                If m2 = 0 Then
                    Dim a As Double = _Koerper.BreiteAusFlaechenmass(_qp * Math.Sin(_Beta0))
                    Lat = a * 180 / Math.PI
                    Lng = _Mittelmeridian
                Else
                    Dim cR As Double = m2 / (2 * _Rq)
                    ' On the sphere the distance from the origin reaches at most 2·_Rq at the
                    ' antipode, so cR above 1 has no inverse.
                    If cR > 1 Then Throw New Proj4Ausnahme("Der Ost- und Nordwert liegt ausserhalb des Bildes der Abbildung.", "+proj=laea")
                    Dim cZ As Double = 2 * Math.Asin(cR)
                    Dim beta2 As Double = Math.Asin(Math.Max(-1, Math.Min(1, (Math.Cos(cZ) * Math.Sin(_Beta0) + _D * ys * Math.Sin(cZ) * Math.Cos(_Beta0) / m2))))
                    Lat = _Koerper.BreiteAusFlaechenmass(_qp * Math.Sin(beta2)) * 180 / Math.PI
                    Lng = _Mittelmeridian + (Math.Atan2(xs * Math.Sin(cZ), _D * m2 * Math.Cos(_Beta0) * Math.Cos(cZ) - _D * _D * ys * Math.Sin(_Beta0) * Math.Sin(cZ))) * 180 / Math.PI
                End If
            End If
        End Sub

        ''' <summary>Längenabstand zum Mittelmeridian im Bogenmass</summary>
        Private Function Bogenabstand(ByVal Lng As Double) As Double
            Dim d As Double = Lng - _Mittelmeridian
            ' Brings the offset into -180..180: for example, Lng 190 with central meridian 0 gives
            ' -170, so sine and cosine take the short way round.
            While d > 180 : d -= 360 : End While
            While d < -180 : d += 360 : End While
            Return d * Math.PI / 180
        End Function
    End Class

End Namespace
