Imports System.Globalization

Namespace Geometrie

    ' Ein Punkt in WGS84, als Breitengrad und Längengrad. Python-Referenz: der (Lat, Lng)-Tuple.
    Public Structure PunktLatLng

        ''' <summary>
        ''' Leer is the point 0/0, so IstLeer is also true for a real position at the equator on the
        ''' prime meridian.
        ''' </summary>
        Public Shared ReadOnly Leer As New PunktLatLng(0, 0)

        ' Der Breitengrad, also die Breite.
        Public Property Lat As Double
        ' Der Längengrad, also die Länge.
        Public Property Lng As Double

        Public Sub New(Lat As Double, Lng As Double)
            Me.Lat = Lat
            Me.Lng = Lng
        End Sub

        Public ReadOnly Property IstLeer As Boolean
            Get
                Return Lat = 0 AndAlso Lng = 0
            End Get
        End Property

        ' Die Rückgabe für Ausgaben ins Log - als Breite/Länge
        Public Overrides Function ToString() As String
            ' Invariant culture keeps the decimal point independent of the system locale; six
            ' decimals, e.g. 52.5 becomes 52.500000.
            Return $"{Lat.ToString("0.000000", CultureInfo.InvariantCulture)}/{Lng.ToString("0.000000", CultureInfo.InvariantCulture)}"
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj IsNot PunktLatLng Then Return False
            Dim anderes As PunktLatLng = DirectCast(obj, PunktLatLng)
            ' Exact Double comparison without tolerance; values differing only by rounding count
            ' as different.
            Return Lat = anderes.Lat AndAlso Lng = anderes.Lng
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Lat.GetHashCode Xor Lng.GetHashCode()
        End Function

        ' Da es eine Struktur ist, ist die Funktion Equals das Gleich-Gleich
        Public Shared Operator =(Links As PunktLatLng, Rechts As PunktLatLng) As Boolean
            Return Links.Equals(Rechts)
        End Operator

        ' Da es eine Struktur ist, ist die Funktion Equals Not das UNgleich
        Public Shared Operator <>(Links As PunktLatLng, Rechts As PunktLatLng) As Boolean
            Return Not Links.Equals(Rechts)
        End Operator

    End Structure

End Namespace
