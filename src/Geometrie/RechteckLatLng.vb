Imports System.Globalization

Namespace Geometrie

    ' Ein Rechteck in WGS84, als Breitengrad und Längengrad, inklusive Ausdehnung nach rechts (Breite) und nach unten (Hoehe),
    ' da Anfang und Anker der Koordinaten links oben ist. Python-Referenz: ((Lat, Lng), (Breite, Höhe))
    Public Structure RechteckLatLng

        ''' <summary>
        ''' Zero-sized rectangle at 0/0; Beschnitten returns it when there is no overlap.
        ''' </summary>
        Public Shared ReadOnly Leer As New RechteckLatLng(0, 0, 0, 0)

        ' Der Breitengrad, also die Breite.
        Public Property Lat As Double
        ' Der Längengrad, also die Länge.
        Public Property Lng As Double
        ' Die Ausdehnung nach rechts (größerer Längengrad!)
        Public Property Breite As Double
        ' Die Ausdehnung nach unten (kleinerer Breitengrad!)
        Public Property Hoehe As Double

        Public Sub New(Lat As Double, Lng As Double, Breite As Double, Hoehe As Double)
            Me.Lat = Lat
            Me.Lng = Lng
            Me.Breite = Breite
            Me.Hoehe = Hoehe
        End Sub

        Public Shared Function AusKanten(Links As Double, Oben As Double, Rechts As Double, Unten As Double) As RechteckLatLng
            ' Oben becomes the anchor latitude, and the extents are positive when Rechts > Links
            ' and Oben > Unten. Example: Links 6, Oben 52, Rechts 8, Unten 50 gives Lat 52, Lng 6,
            ' Breite 2, Hoehe 2.
            Return New RechteckLatLng(Oben, Links, Rechts - Links, Oben - Unten)
        End Function

        Public ReadOnly Property Links As Double
            Get
                Return Lng
            End Get
        End Property

        Public ReadOnly Property Rechts As Double
            Get
                Return Lng + Breite
            End Get
        End Property

        Public ReadOnly Property Oben As Double
            Get
                Return Lat
            End Get
        End Property

        Public ReadOnly Property Unten As Double
            Get
                ' Hoehe extends south, so it is subtracted from the anchor latitude.
                Return Lat - Hoehe
            End Get
        End Property

        Public ReadOnly Property EckeObenLinks As PunktLatLng
            Get
                Return New PunktLatLng(Lat, Lng)
            End Get
        End Property

        Public ReadOnly Property EckeUntenRechts As PunktLatLng
            Get
                Return New PunktLatLng(Unten, Rechts)
            End Get
        End Property

        ' Python-Referenz: beschnitten()
        Public Function Beschnitten(Grenze As RechteckLatLng) As RechteckLatLng
            Dim linkeKante As Double = Math.Max(Links, Grenze.Links)
            Dim rechteKante As Double = Math.Min(Rechts, Grenze.Rechts)
            ' North has the larger latitude, so the overlap's top is the smaller Oben and its
            ' bottom the larger Unten.
            Dim obereKante As Double = Math.Min(Oben, Grenze.Oben)
            Dim untereKante As Double = Math.Max(Unten, Grenze.Unten)

            ' Touching edges produce zero size and also count as no overlap.
            If rechteKante <= linkeKante OrElse obereKante <= untereKante Then Return Leer
            Return AusKanten(linkeKante, obereKante, rechteKante, untereKante)
        End Function

        ' Python-Referenz: rechteck_schneidet_rechteck()
        Public Function Schneidet(Anderes As RechteckLatLng) As Boolean
            ' Rectangles that only share an edge do not intersect.
            If Rechts <= Anderes.Links OrElse Anderes.Rechts <= Links Then Return False
            If Oben <= Anderes.Unten OrElse Anderes.Oben <= Unten Then Return False
            Return True
        End Function

        ' Python-Referenz: rechteck_enthaelt_punkt_latlng()
        Public Function Enthaelt(Punkt As PunktLatLng) As Boolean
            ' Half-open: the left and top edges belong to the rectangle, the right and bottom
            ' edges do not, so a point on a shared edge lies in only one of two neighbours.
            Return Lng <= Punkt.Lng AndAlso Punkt.Lng < Rechts _
                AndAlso Lat >= Punkt.Lat AndAlso Punkt.Lat > Unten
        End Function

        ' Die Rückgabe für Ausgaben ins Log
        Public Overrides Function ToString() As String
            Return $"{Oben.ToString("0.000000", CultureInfo.InvariantCulture)}/{Links.ToString("0.000000", CultureInfo.InvariantCulture)} bis {Unten.ToString("0.000000", CultureInfo.InvariantCulture)}/{Rechts.ToString("0.000000", CultureInfo.InvariantCulture)}"
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj IsNot RechteckLatLng Then Return False
            Dim anderes As RechteckLatLng = DirectCast(obj, RechteckLatLng)
            Return Lat = anderes.Lat AndAlso Lng = anderes.Lng AndAlso Breite = anderes.Breite AndAlso Hoehe = anderes.Hoehe
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Lat.GetHashCode Xor Lng.GetHashCode Xor Breite.GetHashCode Xor Hoehe.GetHashCode()
        End Function

        ' Da es eine Struktur ist, ist die Funktion Equals das Gleich-Gleich
        Public Shared Operator =(Links As RechteckLatLng, Rechts As RechteckLatLng) As Boolean
            Return Links.Equals(Rechts)
        End Operator

        ' Da es eine Struktur ist, ist die Funktion Equals Not das UNgleich
        Public Shared Operator <>(Links As RechteckLatLng, Rechts As RechteckLatLng) As Boolean
            Return Not Links.Equals(Rechts)
        End Operator

    End Structure

End Namespace
