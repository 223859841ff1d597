Imports NORNERIO.Standard.WebTile.Geometrie

Namespace Projektion

    ' Transformation zwischen geodätischen Datumsrahmen. Arbeitet in drei Schritten:
    ' 1. geografisch -> geozentrisch des Herkunfts-Ellipsoids
    ' 2. Drehung, Skalierung und Translation der geozentrischen Koordinaten
    ' 3. geozentrisch -> geografisch des Ziel-Ellipsoids
    ' Drehungen werden in Bogensekunden angegeben und intern in Radiant umgerechnet.
    ' Siehe auch Python-Referenz: ak_datumswechsel.py (datumswechsel-Klasse)
    Public NotInheritable Class Datumswechsel

        ' Eine Bogensekunde - 1 / (60 * 60) Grad -  in Radiant
        Private Const BogenJeSekunde As Double = 0.00000484813681109536

        ' Verschiebung der geozentrischen Koordinaten in Meter
        Private ReadOnly _dx As Double
        Private ReadOnly _dy As Double
        Private ReadOnly _dz As Double

        ''' <summary>
        ''' Rotations in radians, converted from arcseconds: 1 arcsecond is pi / 648000, about
        ''' 4.848e-6.
        ''' </summary>
        Private ReadOnly _rx As Double
        Private ReadOnly _ry As Double
        Private ReadOnly _rz As Double

        ''' <summary>
        ''' Scale factor from ppm, e.g. s = 2 gives 1.000002.
        ''' </summary>
        Private ReadOnly _Massstab As Double

        ' In reinen Verschiebungen sind weder Drehung noch Skalierung nötig, daher wird dann der Schnellweg genommen.
        Private ReadOnly _NurVerschiebung As Boolean

        ' Reine Verschiebung zwischen WGS84 und dem Potsdamer Datum.
        Public Shared ReadOnly Wgs84NachPotsdam As New Datumswechsel(606, 23, 413)

        ' Eine reine Verschiebung: Drehung und Skalierung sind 0.
        Public Sub New(dx As Double, dy As Double, dz As Double)
            Me.New(dx, dy, dz, 0, 0, 0, 0)
        End Sub

        ' Verschiebung, Drehung (Bogensekunden) und Skalierung (ppm).
        Public Sub New(dx As Double, dy As Double, dz As Double, rx As Double, ry As Double, rz As Double, s As Double)
            _dx = dx
            _dy = dy
            _dz = dz
            _rx = rx * BogenJeSekunde
            _ry = ry * BogenJeSekunde
            _rz = rz * BogenJeSekunde
            _Massstab = 1 + s / 1000000
            ' Checks the raw inputs; only exact zeros select the shift-only path, which gives the
            ' same result as the full formula with no rotation and scale 1.
            _NurVerschiebung = rx = 0 AndAlso ry = 0 AndAlso rz = 0 AndAlso s = 0
        End Sub

        ' Rechnet die Koordinaten aus Lat/Lng-im Quell-Ellipsoid auf Lat/Lng im Ziel-Ellipsoid um.
        ' Die Transformationsparameter werden dabei abgezogen ("Hin").
        Public Sub Rechne(Lat As Double, Lng As Double, Von As Ellipsoid, Nach As Ellipsoid, ByRef LatOut As Double, ByRef LngOut As Double)
            Dim quellX As Double, quellY As Double, quellZ As Double
            NachGeozentrisch(Lat, Lng, Von, quellX, quellY, quellZ)

            If _NurVerschiebung Then
                VonGeozentrisch(quellX - _dx, quellY - _dy, quellZ - _dz, Nach, LatOut, LngOut)
                Return
            End If

            ' Order is the reverse of RechneZurueck: remove the shift, undo the scale, then rotate
            ' with the transposed matrix.
            Dim x0 As Double = (quellX - _dx) / _Massstab
            Dim y0 As Double = (quellY - _dy) / _Massstab
            Dim z0 As Double = (quellZ - _dz) / _Massstab

            ' Linearised rotation for small angles; Rechne and RechneZurueck invert each other
            ' only to first order in the angles.
            Dim x1 As Double = x0 + _rz * y0 - _ry * z0
            Dim y1 As Double = -_rz * x0 + y0 + _rx * z0
            Dim z1 As Double = _ry * x0 - _rx * y0 + z0

            VonGeozentrisch(x1, y1, z1, Nach, LatOut, LngOut)
        End Sub

        ' Wie Rechne, nur mit den Transformationsparametern in Gegenrichtung angewendet ("Rueck").
        Public Sub RechneZurueck(Lat As Double, Lng As Double, Von As Ellipsoid, Nach As Ellipsoid, ByRef LatOut As Double, ByRef LngOut As Double)
            Dim quellX As Double, quellY As Double, quellZ As Double
            NachGeozentrisch(Lat, Lng, Von, quellX, quellY, quellZ)

            If _NurVerschiebung Then
                VonGeozentrisch(quellX + _dx, quellY + _dy, quellZ + _dz, Nach, LatOut, LngOut)
                Return
            End If

            Dim x0 As Double = _dx + _Massstab * (quellX - _rz * quellY + _ry * quellZ)
            Dim y0 As Double = _dy + _Massstab * (_rz * quellX + quellY - _rx * quellZ)
            Dim z0 As Double = _dz + _Massstab * (-_ry * quellX + _rx * quellY + quellZ)

            VonGeozentrisch(x0, y0, z0, Nach, LatOut, LngOut)
        End Sub

        ' Geografische Koordinaten (Grad) in geozentrische Koordinaten (XYZ) umrechnen.
        Private Shared Sub NachGeozentrisch(Lat As Double, Lng As Double, Koerper As Ellipsoid, ByRef X As Double, ByRef Y As Double, ByRef Z As Double)
            ' Height is taken as zero, so only latitude and longitude are carried through.
            Dim breiteRad As Double = Lat * Math.PI / 180
            Dim laengeRad As Double = Lng * Math.PI / 180

            ' Querkrümmungshalbmesser
            Dim N As Double = Koerper.A / Math.Sqrt(1 - Koerper.E2 * (Math.Sin(breiteRad) ^ 2))

            X = N * Math.Cos(breiteRad) * Math.Cos(laengeRad)
            Y = N * Math.Cos(breiteRad) * Math.Sin(laengeRad)
            Z = N * (1 - Koerper.E2) * Math.Sin(breiteRad)
        End Sub

        ' Geozentrische Koordinaten (XYZ) in geografische Koordinaten (Grad) umrechnen - iterativ.
        Private Shared Sub VonGeozentrisch(X As Double, Y As Double, Z As Double, Koerper As Ellipsoid, ByRef Lat As Double, ByRef Lng As Double)
            Dim p As Double = Math.Sqrt(X * X + Y * Y)
            ' Start value assumes zero height above the target ellipsoid.
            Dim breiteRad As Double = Math.Atan2(Z, p * (1 - Koerper.E2))

            ' At most 12 steps; stops once the latitude changes by less than 1e-12 radians,
            ' otherwise returns the last estimate.
            For i As Integer = 1 To 12
                Dim N As Double = Koerper.A / Math.Sqrt(1 - Koerper.E2 * (Math.Sin(breiteRad) ^ 2))
                ' naeherung is the height over the target ellipsoid; it only feeds the next step
                ' and is not returned.
                Dim naeherung As Double = p / Math.Cos(breiteRad) - N
                Dim neu As Double = Math.Atan2(Z, p * (1 - Koerper.E2 * N / (N + naeherung)))
                Dim delta As Double = neu - breiteRad
                breiteRad = neu
                If Math.Abs(delta) < 0.000000000001 Then Exit For
            Next

            Lat = breiteRad * 180 / Math.PI
            ' Longitude follows from X and Y alone, in the range -180 to 180.
            Lng = Math.Atan2(Y, X) * 180 / Math.PI
        End Sub

    End Class

End Namespace
