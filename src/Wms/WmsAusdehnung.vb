Imports System.Globalization
Imports System.Xml.Linq

Namespace Wms

''' <summary>
''' Beschreibt eine geographische Ausdehnung (Rechteck), die für ein
''' Koordinatensystem innerhalb der angegebenen Rechteckgrenzen von einer
''' Ebene abgedeckt wird.
''' </summary>
Public NotInheritable Class WmsAusdehnung

    ''' <summary>
    ''' Ruft den Namen des WGS- oder EPSG-Koordinatensystems ab oder legt ihn fest.
    ''' </summary>
    Public Property Kennung As String = ""

    ''' <summary>
    ''' Ruft die Minimum-X-Koordinate des Rechteckes ab, das die Ausdehnung
    ''' begrenzt, oder legt sie fest.
    ''' </summary>
    Public Property MinX As Double

    ''' <summary>
    ''' Ruft die Minimum-Y-Koordinate des Rechteckes ab, das die Ausdehnung
    ''' begrenzt, oder legt sie fest.
    ''' </summary>
    Public Property MinY As Double

    ''' <summary>
    ''' Ruft die Maximum-X-Koordinate des Rechteckes ab, das die Ausdehnung
    ''' begrenzt, oder legt sie fest.
    ''' </summary>
    Public Property MaxX As Double

    ''' <summary>
    ''' Ruft die Maximum-Y-Koordinate des Rechteckes ab, das die Ausdehnung
    ''' begrenzt, oder legt sie fest.
    ''' </summary>
    Public Property MaxY As Double

    ''' <summary>
    ''' Ruft die optionale Objekt-Auflösung in X-Richtung ab oder legt sie fest.
    ''' </summary>
    Public Property AufloesungX As Double?

    ''' <summary>
    ''' Ruft die optionale Objekt-Auflösung in Y-Richtung ab oder legt sie fest.
    ''' </summary>
    Public Property AufloesungY As Double?

    ''' <summary>
    ''' Füllt ein Begrenzungsrechteck-Objekt aus der in einer XML-Antwort
    ''' auf eine WMS-GetCapabilities-Anfrage übergebenen XML-Notation. Diese
    ''' wird in Elementen der Form „BoundingBox” als Attribute übergeben.
    ''' </summary>
    ''' <param name="Knoten">XML-Element, das die Eigenschaften der
    ''' Ausdehnung enthält.</param>
    Friend Shared Function AusXml(Knoten As XElement) As WmsAusdehnung
        If Knoten Is Nothing Then Return Nothing

        ' CRS (the 1.3.0 form) is tried before SRS, and the upper-case spelling before the lower.
        ' A box without any of them is dropped.
        Dim Kennung = Attributwert(Knoten, "CRS", "crs", "SRS", "srs")
        If Kennung Is Nothing Then Return Nothing

        Dim MinX As Double
        ' A missing or unreadable corner drops the whole box instead of defaulting it to 0, and
        ' the caller then skips it.
        If Not Zahl(Knoten, "minx", MinX) Then Return Nothing

        Dim MinY As Double
        If Not Zahl(Knoten, "miny", MinY) Then Return Nothing

        Dim MaxX As Double
        If Not Zahl(Knoten, "maxx", MaxX) Then Return Nothing

        Dim MaxY As Double
        If Not Zahl(Knoten, "maxy", MaxY) Then Return Nothing

        ' Coordinates are kept in the answer's axis order. For EPSG:4326 in WMS 1.3.0, MinX is a
        ' latitude, which WmsEbene handles when reading it.
        Dim e = New WmsAusdehnung With {
            .Kennung = Kennung.Trim,
            .MinX = MinX, .MinY = MinY,
            .MaxX = MaxX, .MaxY = MaxY}

        Dim AuflX As Double
        ' resx and resy are optional, and when missing or unreadable the resolution stays Nothing.
        If Zahl(Knoten, "resx", AuflX) Then e.AufloesungX = AuflX
        Dim AuflY As Double
        If Zahl(Knoten, "resy", AuflY) Then e.AufloesungY = AuflY

        Return e
    End Function

    ''' <summary>
    ''' Füllt ein Begrenzungsrechteck-Objekt mit der allgemeinen geographischen
    ''' Ausdehnung („LatLonBoundingBox”).
    ''' </summary>
    ''' <param name="Knoten">XML-Knoten, der die ursprüngliche
    ''' Ausdehnungsangabe enthält.</param>
    Friend Shared Function AusLatLonXml(Knoten As XElement) As WmsAusdehnung
        If Knoten Is Nothing Then Return Nothing

        Dim MinX As Double
        If Not Zahl(Knoten, "minx", MinX) Then Return Nothing

        Dim MinY As Double
        If Not Zahl(Knoten, "miny", MinY) Then Return Nothing

        Dim MaxX As Double
        If Not Zahl(Knoten, "maxx", MaxX) Then Return Nothing

        Dim MaxY As Double
        If Not Zahl(Knoten, "maxy", MaxY) Then Return Nothing

        ' LatLonBoundingBox carries no CRS attribute. It is tagged CRS:84 so callers read MinX and
        ' MaxX as longitudes.
        Return New WmsAusdehnung With {.Kennung = "CRS:84", .MinX = MinX, .MinY = MinY,
                                    .MaxX = MaxX, .MaxY = MaxY}
    End Function

    ' Liest den Wert eines Attributes aus, nach dem in der angegebenen
    ' Reihenfolge gesucht wird. Wenn die Attribute nicht vorkommen, wird
    ' Nothing zurückgegeben.
    Private Shared Function Attributwert(Knoten As XElement, ParamArray Namen As String()) As String
        For Each Name In Namen
            ' Knoten must not be Nothing. Only AusXml calls this, after its own check.
            Dim e = Knoten.Attribute(XName.Get(Name))
            If e IsNot Nothing Then Return e.Value
        Next
        Return Nothing
    End Function

    ' Liest eine Fließkommazahl aus, die in einem Attribut hinterlegt ist.
    ' Wenn das Attribut nicht vorkommt, wird False zurückgegeben, ohne
    ' die übergebene Variable zu verändern.
    Private Shared Function Zahl(Knoten As XElement, Name As String, ByRef Wert As Double) As Boolean
        ' Same precondition as Attributwert. A present but unreadable value returns False and
        ' leaves Wert at 0.
        Dim e = Knoten.Attribute(XName.Get(Name))
        If e Is Nothing Then Return False
        Return Double.TryParse(e.Value, NumberStyles.Float,
                               CultureInfo.InvariantCulture,
                               Wert)
    End Function

    ''' <summary>
    ''' Gibt eine Textdarstellung der Rechteckausdehnung zurück.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' "R" keeps enough digits for the text to parse back to the same Double, and invariant
        ' culture writes a dot, e.g. "CRS:84: -180 -90 180 90".
        Return Kennung & ": " & MinX.ToString("R", CultureInfo.InvariantCulture) &
            " " & MinY.ToString("R", CultureInfo.InvariantCulture) & " " &
            MaxX.ToString("R", CultureInfo.InvariantCulture) & " " &
            MaxY.ToString("R", CultureInfo.InvariantCulture)
    End Function

End Class

End Namespace
