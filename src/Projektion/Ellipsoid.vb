Namespace Projektion

    ' Beschreibt einen Rotationsellipsoid durch den Radius am Äquator und die Abplattung.
    ' Siehe auch Python-Referenz: ak_ellipsoid.py (ellipsoid-Klasse)
    Public NotInheritable Class Ellipsoid

        ' Die zugrundeliegenden Hauptdaten, Äquator-Radius und Abplattung, ...
        Public ReadOnly Property A As Double
        Public ReadOnly Property F As Double

        ''' <summary>
        ''' A in metres, F as 1 over the inverse flattening; WGS84 and GRS80 differ only in F.
        ''' </summary>
        Public Shared ReadOnly Wgs84 As New Ellipsoid(6378137, 1 / 298.257223563)
        Public Shared ReadOnly Grs80 As New Ellipsoid(6378137, 1 / 298.257222101)
        Public Shared ReadOnly Bessel1841 As New Ellipsoid(6377397.155, 1 / 299.1528128)
        Public Shared ReadOnly Krassowsky1940 As New Ellipsoid(6378245, 1 / 298.3)

        ' ... dann das Quadrat der ersten numerischen Exzentrizität
        Public ReadOnly Property E2 As Double
            Get
                ' e² = 2f - f², about 0.00669438 for WGS84.
                Return F * (2 - F)
            End Get
        End Property

        Public ReadOnly Property EStrich2 As Double
            Get
                ' Second eccentricity squared, e² / (1 - e²), about 0.00673950 for WGS84.
                Return E2 / (1 - E2)
            End Get
        End Property

        ' Die erste Exzentrizität
        Public ReadOnly Property E As Double
            Get
                Return Math.Sqrt(E2)
            End Get
        End Property

        Public Sub New(A As Double, F As Double)
            Me.A = A
            Me.F = F
        End Sub

        ' Länge des Bogens vom Äquator zur Breite B (Breite in Radiant). Formel der Meridian-Länge.
        Public Function Meridianbogen(B As Double) As Double
            ' Kurzalias
            Dim exz2 As Double = E2
            ' Series in e² truncated after the e⁸ terms; result in the unit of A, and 0 for B = 0.
            Return A * ((1 - (exz2 / 4) - ((3 * (exz2 ^ 2)) / 64) - ((5 * (exz2 ^ 3)) / 256) - ((175 * (exz2 ^ 4)) / 16384)) * B _
                    - ((3 * exz2 / 8) + (3 * (exz2 ^ 2) / 32) + (45 * (exz2 ^ 3) / 1024) + (105 * (exz2 ^ 4) / 4096)) * Math.Sin(2 * B) _
                    + ((15 * (exz2 ^ 2) / 256) + (45 * (exz2 ^ 3) / 1024) + (525 * (exz2 ^ 4) / 16384)) * Math.Sin(4 * B) _
                    - ((35 * (exz2 ^ 3) / 3072) + (175 * (exz2 ^ 4) / 12288)) * Math.Sin(6 * B) _
                    + (315 * (exz2 ^ 4) / 131072) * Math.Sin(8 * B))
        End Function

        ' Breite des Fußpunktes eines Meridian-Abschnittes, beginnend am Äquator mit der Länge Bogen
        Public Function Fusspunktbreite(Bogen As Double) As Double
            Dim exz2 As Double = E2
            ' Hilfsgroesse der dritten Abplattung.
            Dim n As Double = ((1 - Math.Sqrt(1 - exz2)) / (1 + Math.Sqrt(1 - exz2)))

            Dim breite0 As Double = Bogen / (A * (1 - (exz2 / 4) - (3 * (exz2 ^ 2) / 64) - (5 * (exz2 ^ 3) / 256)))
            ' Result in radians; breite0 is the arc divided by A times the leading series
            ' coefficient, then corrected by a series in n.
            Return breite0 + (3 * n / 2 - 27 * (n ^ 3) / 32) * Math.Sin(2 * breite0) _
                     + (21 * (n ^ 2) / 16 - 55 * (n ^ 4) / 32) * Math.Sin(4 * breite0) _
                     + 151 * (n ^ 3) / 96 * Math.Sin(6 * breite0) _
                     + 1097 * (n ^ 4) / 512 * Math.Sin(8 * breite0)
        End Function

        ' Flächenmass eines Kugelgürtels von der Breite 0 bis Breite B (B in Radiant).
        Public Function Flaechenmass(B As Double) As Double
            Dim s As Double = Math.Sin(B)
            ' The ellipsoid formula divides by the eccentricity, so the sphere needs its own case.
            If E2 = 0 Then Return (2 * s)  ' Kugel-Sonderfall (kein Ellipsoid): Flächenmass = 2 * sin(B)
            Dim exz As Double = E
            Return (1 - E2) * (s / (1 - E2 * s * s) - Math.Log((1 - exz * s) / (1 + exz * s)) / (2 * exz))
        End Function

        ' Das Flächenmass vom Äquator bis zum Pol (B = Pi/2). 2 für eine Kugel.
        Public ReadOnly Property FlaechenmassAmPol As Double
            Get
                Return Flaechenmass(Math.PI / 2)
            End Get
        End Property

        ' Breite (Radiant) einer Kugelzone, oder Band, vom Äquator bis zu diesem Flächenmaß.
        Public Function BreiteAusFlaechenmass(q As Double) As Double
            ' Clamping q / 2 to -1..1 keeps Asin from returning NaN for values past the pole.
            If E2 = 0 Then Return Math.Asin(Math.Max(-1, Math.Min(1, q / 2)))
            ' Within 1e-12 of the pole value, or beyond it, the pole latitude is returned with the
            ' sign of q.
            If Math.Abs(q) >= FlaechenmassAmPol - 0.000000000001 Then Return Math.Sign(q) * Math.PI / 2

            ' Näherungsverfahren nach Newton, Startwert ist die Kugel
            Dim exz As Double = E
            Dim exz2 As Double = E2
            Dim breite As Double = Math.Asin(Math.Max(-1, Math.Min(1, q / 2)))

            ' At most 12 Newton steps with a 1e-12 radian stop; without convergence the last
            ' estimate is returned.
            For i = 1 To 12

                Dim s As Double = Math.Sin(breite)
                Dim halbmesser As Double = 2 * Math.Cos(breite)
                If halbmesser = 0 Then Exit For  ' am Pol ist kein weiterer Schritt möglich

                Dim delta As Double = (Math.Pow(1 - exz2 * s * s, 2) / halbmesser) * (q / (1 - exz2) - s / (1 - exz2 * s * s) + Math.Log((1 - exz * s) / (1 + exz * s)) / (2 * exz))
                breite += delta
                If Math.Abs(delta) < 0.000000000001 Then Exit For
            Next
            Return breite
        End Function


    End Class

End Namespace
