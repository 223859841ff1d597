' Models an open polyline of latitude/longitude points that is drawn and hit-tested in screen
' space through a caller-supplied conversion to pixel points. Zeichne and Trifft both skip
' invisible lines and need at least two points. Trifft measures the pixel distance to each segment
' with AbstandZurStrecke.
Imports System.Drawing.Drawing2D
Imports NORNERIO.Standard.WebTile.Geometrie

Namespace Steuerung


  ''' <summary>
  ''' Ein Linienzug (offene Kette); wird verbunden, nicht geschlossen.
  ''' </summary>
  Public Class Linienzug

    Public ReadOnly Property Punkte As List(Of PunktLatLng) = New List(Of PunktLatLng)
    Public Property Name As String = ""
    Public Property Tag As Object
    Public Property Linienfarbe As Color = Color.OrangeRed
    Public Property Linienstaerke As Single = 3
    Public Property Linienart As DashStyle = DashStyle.Solid
    Public Property IstSichtbar As Boolean = True
    Public Property NimmtTreffer As Boolean = True

    Public Sub New()
    End Sub

    Public Sub New(Punkte As IEnumerable(Of PunktLatLng))
      ' Points are copied into the own list; Nothing gives an empty line.
      If Punkte IsNot Nothing Then Me.Punkte.AddRange(Punkte)
    End Sub

    Public Sub New(Punkte As IEnumerable(Of PunktLatLng), Name As String)
      If Punkte IsNot Nothing Then Me.Punkte.AddRange(Punkte)
      Me.Name = If(Name, "")
    End Sub

    Public Overridable Sub Zeichne(Zeichenflaeche As Graphics,
                                   Umrechnung As Func(Of PunktLatLng, Point))
      If Not IstSichtbar OrElse Zeichenflaeche Is Nothing OrElse Umrechnung Is Nothing Then Return
      ' A single point has no segment to draw, and DrawLines needs at least two points.
      If Punkte.Count < 2 Then Return

      Dim Bildpunkte(Punkte.Count - 1) As Point
      For i As Integer = 0 To Punkte.Count - 1
        Bildpunkte(i) = Umrechnung(Punkte(i))
      Next

      ' The pen is disposed after drawing; round caps and joins smooth the corners of thick lines.
      Using Stift As New Pen(Linienfarbe, Linienstaerke)
        Stift.DashStyle = Linienart
        Stift.StartCap = LineCap.Round
        Stift.EndCap = LineCap.Round
        Stift.LineJoin = LineJoin.Round
        Zeichenflaeche.DrawLines(Stift, Bildpunkte)
      End Using
    End Sub

    Public Function Trifft(Gesucht As Point,
                           Umrechnung As Func(Of PunktLatLng, Point),
                           Toleranz As Double) As Boolean
      If Not IstSichtbar Then Return False
      If Punkte.Count < 2 OrElse Umrechnung Is Nothing Then Return False

      ' Each point is converted once and reused as the start of the next segment. The first
      ' segment within Toleranz, measured in pixels, ends the search.
      Dim Vorige As Point = Umrechnung(Punkte(0))
      For i As Integer = 1 To Punkte.Count - 1
        Dim Aktuelle As Point = Umrechnung(Punkte(i))
        If AbstandZurStrecke(Gesucht, Vorige, Aktuelle) <= Toleranz Then Return True
        Vorige = Aktuelle
      Next
      Return False
    End Function

    Private Shared Function AbstandZurStrecke(Punkt As Point,
                                              Von As Point,
                                              Nach As Point) As Double
      Dim dx As Double = Nach.X - Von.X
      Dim dy As Double = Nach.Y - Von.Y
      Dim laenge2 As Double = dx * dx + dy * dy
      ' A zero-length segment reduces to the distance from its single point.
      If laenge2 = 0 Then
        Return Math.Sqrt((Punkt.X - Von.X) ^ 2 + (Punkt.Y - Von.Y) ^ 2)
      End If
      Dim t As Double = ((Punkt.X - Von.X) * dx + (Punkt.Y - Von.Y) * dy) / laenge2
      ' Clamping t to 0..1 keeps the foot point on the segment: Von (0,0), Nach (10,0), Punkt
      ' (15,3) gives t 1.5, clamped to 1, distance sqrt(25+9) ≈ 5.83.
      t = Math.Max(0, Math.Min(1, t))
      Dim px As Double = Von.X + t * dx
      Dim py As Double = Von.Y + t * dy
      Return Math.Sqrt((Punkt.X - px) ^ 2 + (Punkt.Y - py) ^ 2)
    End Function

  End Class

End Namespace
