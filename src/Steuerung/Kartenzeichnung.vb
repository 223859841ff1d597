Imports System.Drawing.Drawing2D
Imports NORNERIO.Standard.WebTile.Geometrie

Namespace Steuerung

    ''' <summary>
    ''' Eine Markierung auf der Karte: Bild, Farbe, Art und/oder ein Hinweistext mit
    ''' Position auf der Erdoberfläche.
    ''' </summary>
    ''' <remarks>
    ''' Eine Markierung lässt sich auf 2 Arten definieren
    ''' - eine Position ohne Bild: es wird ein Symbol nach der Art gezeichnet
    ''' (Nadel, Kreuz, Kreis oder Pfeil) bzw. das Bild aus der SymbolQuelle verwendet.
    ''' - eine Position und ein Bild: das Bild wird in der Kartenansicht an der Position eingeblendet.
    ''' Voreinstellung ist unten in der Mitte, so fällt bei einem Nadelbild die Nadelspitze auf die Position.
    ''' </remarks>
    Public Class Markierung
        Public Sub New

            Me.Farbe = Drawing.Color.Red
            ' This assigns the field directly, bypassing the Art setter and its colour change.
            Me._Art = Nadelart.Rot
            Me._Versatz = Drawing.Point.Empty
            Me.BildMittig = False
            Me._VersatzGesetzt = False
            Me.Hinweis = ""
            Me.HinweisZeigen = HinweisArt.BeiBeruehrung
            Me.HinweisSchrift = Nothing
            Me.HinweisFarbe = Drawing.Color.Empty
            Me.IstSichtbar = True
            Me.NimmtTreffer = True
        End Sub
        Public Sub New(ByVal Position As PunktLatLng)
            Me.New()
            Me.Position = Position
        End Sub
        Public Sub New(ByVal Position As PunktLatLng, ByVal Bild As Drawing.Image)
            Me.New()
            Me.Position = Position
            Me.Bild = Bild
            ' This goes through the Versatz property, so it counts as explicitly set and
            ' BildMittig has no effect until VersatzZuruecksetzen. For example, a 32x40 image
            ' gives (-16,-40).
            If Bild IsNot Nothing Then
                'unten in der Mitte
                Me.Versatz = New Drawing.Point(-Bild.Width \ 2, -Bild.Height)
            End If
        End Sub
        Public Sub New(ByVal Position As PunktLatLng, ByVal Art As Nadelart)
            Me.New()
            Me.Position = Position
            Me.Art = Art
        End Sub

        Public Property Position As PunktLatLng
        Public Property Bild As Drawing.Image

        ''' <summary>
        ''' Symbolquelle: liefert für eine Nadelart ein Bild (oder Nothing)
        ''' Gilt für alle Instanzen der Markierung
        ''' </summary>
        ''' <returns>Funktion</returns>
        Public Shared Property SymbolQuelle As Func(Of Nadelart, Drawing.Image)
            Set(ByVal value As Func(Of Nadelart, Drawing.Image))
                _SymbolQuelle = value
                ' Clearing the cache stops images from the previous source from being returned
                ' once a new source is set.
                _Symbole.Clear()
            End Set
            Get
                Return _SymbolQuelle
            End Get
        End Property

        ''' <summary>
        ''' Wirksames Bild: _Bild oder aus SymbolQuelle
        ''' </summary>
        Private ReadOnly Property WirksamesBild() As Drawing.Image
            Get
                If _Bild IsNot Nothing Then
                    Return _Bild
                ElseIf _SymbolQuelle Is Nothing Then
                    Return Nothing
                Else
                    ' The cache is shared by all markers and keyed only by Nadelart, so
                    ' SymbolQuelle is called at most once per kind until the source is replaced. A
                    ' Nothing result is cached as well, and that kind then keeps using the drawn
                    ' symbol.
                    If Not _Symbole.ContainsKey(_Art) Then _Symbole(_Art) = _SymbolQuelle(_Art)
                    Return _Symbole(_Art)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Zwischenspeicher der Symbolbilder je Nadelart: wird nur angewandt wenn _Bild Nothing ist
        ''' </summary>
        Private Shared ReadOnly _Symbole As New Dictionary(Of Nadelart, Drawing.Image)
        Private Shared _SymbolQuelle As Func(Of Nadelart, Drawing.Image)


        Public Property Farbe As Drawing.Color
        Public Property Art As Nadelart
            Set(ByVal value As Nadelart)
                ' Setting Art overwrites Farbe for the listed kinds, so set Farbe after Art to
                ' keep a custom colour. Kinds not listed, such as Kreis and Ohne, keep the current
                ' Farbe.
                Me._Art = value
                Select Case value
                    Case Nadelart.Rot, Nadelart.RotKlein
                        Me.Farbe = Drawing.Color.Red
                    Case Nadelart.Gruen
                        Me.Farbe = Drawing.Color.ForestGreen
                    Case Nadelart.BlauKlein
                        Me.Farbe = Drawing.Color.RoyalBlue
                    Case Nadelart.Pfeil
                        Me.Farbe = Drawing.Color.DarkSlateGray
                    Case Nadelart.Kreuz
                        Me.Farbe = Drawing.Color.Red
                End Select
            End Set
            Get
                Return _Art
            End Get
        End Property
        Private _Art As Nadelart = Nadelart.Rot

        Private ReadOnly Property IstKlein As Boolean
            Get
                Return _Art = Nadelart.RotKlein OrElse _Art = Nadelart.BlauKlein
            End Get
        End Property

        Private _Versatz As New Drawing.Point()
        Public Property BildMittig As Boolean

        ''' <summary>
        ''' This flag is needed because (0,0) is a valid explicit offset and cannot mark "not set".
        ''' </summary>
        Private _VersatzGesetzt As Boolean = False

        Public Property Versatz As Drawing.Point
            Set(ByVal value As Drawing.Point)
                _Versatz = value
                _VersatzGesetzt = True
            End Set
            Get
                Return _Versatz
            End Get
        End Property

        ''' <summary>
        ''' Versatz wieder auf Voreinstellung zurücksetzen: danach ergibt sich der Versatz
        ''' aus dem Bild und BildMittig.
        ''' </summary>
        Public Sub VersatzZuruecksetzen()
            Me._Versatz = New Drawing.Point
            Me._VersatzGesetzt = False
        End Sub
        ''' <summary>
        ''' Versatz für das Bild, gesetzt oder aus Bildgröße und BildMittig
        ''' </summary>
        ''' <param name="Bild"></param>
        Private Function VersatzFuer(ByVal Bild As Drawing.Image) As Drawing.Point
            Dim rg As Drawing.Point
            ' An explicitly set Versatz always wins over BildMittig. Integer division truncates
            ' toward zero: a 15x30 image gives (-7,-30), or (-7,-15) when BildMittig is set.
            If _VersatzGesetzt OrElse Bild Is Nothing Then
                rg = _Versatz
            Else
                If Me.BildMittig Then
                    rg = New Drawing.Point((0 - Bild.Width) \ 2, (0 - Bild.Height) \ 2)
                Else
                    rg = New Drawing.Point((0 - Bild.Width) \ 2, (0 - Bild.Height))
                End If
            End If
            VersatzFuer = rg
        End Function

        Public Property Tag As Object

        Public Property Hinweis As String = ""       'angezeigter Kartentext im Hinweisfeld
        Public Property HinweisZeigen As HinweisArt = HinweisArt.BeiBeruehrung
        Public Property HinweisSchrift As Drawing.Font = Nothing
        Public Property HinweisFarbe As Drawing.Color = Drawing.Color.Empty
        Public Property IstSichtbar As Boolean = True
        Public Property NimmtTreffer As Boolean = True

        Private _Groesse As Drawing.Size?
        Public Property Groesse As Drawing.Size
            Get
                ' An explicit Groesse wins, then the image size, then the size of the drawn
                ' symbol.
                If _Groesse.HasValue Then Return _Groesse.Value
                Dim b As Drawing.Image = Me.WirksamesBild
                If b IsNot Nothing Then Return b.Size
                Return New Drawing.Size(Me.Breite, Me.Hoehe)
            End Get
            Set(ByVal value As Drawing.Size)
                _Groesse = value
            End Set
        End Property

        ''' <summary>
        ''' Breite des gezeichneten Symbols in Pixel
        ''' </summary>
        Private ReadOnly Property Breite As Integer
            Get
                ' The cross is 23 pixels square, which is 2 * KreuzArm + 1.
                If _Art = Nadelart.Kreuz Then Return 23
                ' Small pins are 8x12 pixels and normal pins are 14x22.
                Return If(Me.IstKlein, 8, NadelBreite)
            End Get
        End Property

        ''' <summary>
        ''' Höhe des gezeichneten Symbols in Pixel
        ''' </summary>
        Private ReadOnly Property Hoehe As Integer
            Get
                If _Art = Nadelart.Kreuz Then Return 23
                Return If(Me.IstKlein, 12, NadelHoehe)
            End Get
        End Property

        Private Const NadelBreite As Integer = 14
        Private Const NadelHoehe As Integer = 22
        Private Const KreuzArm As Integer = 11
        Private Const KreuzLuecke As Integer = 3

        ''' <summary>
        ''' Kreis und Kreuz sitzen mittig auf der Position
        ''' </summary>
        Private ReadOnly Property SitztMittig As Boolean
            Get
                Return _Art = Nadelart.Kreuz OrElse _Art = Nadelart.Kreis
            End Get
        End Property

        ''' <summary>
        ''' Zeichnen auf das Grafikobjekt zur angegebenen Position.
        ''' Nur angewandt wenn IstSichtbar, der Rest ergibt sich aus Art bzw. Bild
        ''' </summary>
        ''' <param name="Zeichenflaeche"></param>
        ''' <param name="Stelle"></param>
        ''' <remarks>Als Overridable deklariert, damit die Methode überschrieben werden kann</remarks>
        Public Overridable Sub Zeichne(ByVal Zeichenflaeche As Drawing.Graphics, ByVal Stelle As Drawing.Point)

            If Not Me.IstSichtbar OrElse Zeichenflaeche Is Nothing Then Return

            ' An image, whether set directly or taken from SymbolQuelle, takes precedence over the
            ' drawn symbol. Versatz applies only to images.
            Dim nadelBild As Drawing.Image = Me.WirksamesBild
            If nadelBild IsNot Nothing Then
                Dim rg As Drawing.Point = Me.VersatzFuer(nadelBild)
                Zeichenflaeche.DrawImage(nadelBild, Stelle.X + rg.X, Stelle.Y + rg.Y)
            Else
                Me.ZeichneNadel(Zeichenflaeche, Stelle)
            End If
        End Sub

        ''' <summary>
        ''' Nadel zeichnen. Art steuert die Form, die Leinwand ist transparent.
        ''' </summary>
        ''' <param name="Zeichenflaeche"></param>
        ''' <param name="Stelle"></param>
        ''' <remarks>bearbeitet 13.04.2020</remarks>
        Private Sub ZeichneNadel(ByVal Zeichenflaeche As Drawing.Graphics, ByVal Stelle As Drawing.Point)

            Dim zeichenBreite As Integer
            Dim zeichenHoehe As Integer
            Dim spitzenBreite As Integer
            Dim objektGebiet As Drawing.Rectangle
            Dim eckPunkte(2) As Drawing.Point

            If _Art = Nadelart.Ohne Then Return
            If _Art = Nadelart.Pfeil Then Me.ZeichnePfeil(Zeichenflaeche, Stelle) : Return
            If _Art = Nadelart.Kreuz Then Me.ZeichneKreuz(Zeichenflaeche, Stelle) : Return
            If _Art = Nadelart.Kreis Then Me.ZeichneKreis(Zeichenflaeche, Stelle) : Return

            zeichenBreite = Me.Breite
            zeichenHoehe = Me.Hoehe

            ' The half-width of the needle is at least 2: width 14 gives 3, width 8 gives 2.
            spitzenBreite = Math.Max(2, zeichenBreite \ 4)

            ' The head is a circle with a diameter equal to the width, sitting at the top. For a
            ' 14x22 pin it spans Y-22 to Y-8.
            objektGebiet = New Drawing.Rectangle(Stelle.X - zeichenBreite \ 2, Stelle.Y - zeichenHoehe, zeichenBreite, zeichenBreite)

            ' The needle base sits 3 pixels above the bottom of the head so the triangle starts
            ' under the head. For 14x22 the base is at Y-11, from X-3 to X+3.
            eckPunkte(0) = New Drawing.Point(Stelle.X - spitzenBreite, Stelle.Y - zeichenHoehe + zeichenBreite - 3)
            eckPunkte(1) = New Drawing.Point(Stelle.X + spitzenBreite, Stelle.Y - zeichenHoehe + zeichenBreite - 3)
            eckPunkte(2) = New Drawing.Point(Stelle.X, Stelle.Y)

            Using pinsel As New Drawing.SolidBrush(Me.Farbe)
                ' The needle is filled before the head so the head covers the base of the
                ' triangle.
                Zeichenflaeche.FillPolygon(pinsel, eckPunkte)	' Nadel selbst
                Zeichenflaeche.FillEllipse(pinsel, objektGebiet)		' Kopf
            End Using
            ' The outline is black at alpha 160, so it is semi-transparent.
            Using rand As New Drawing.Pen(Drawing.Color.FromArgb(160, Drawing.Color.Black))
                Zeichenflaeche.DrawEllipse(rand, objektGebiet)	' Rand des Kopfes
            End Using
        End Sub

        Private Sub ZeichneKreis(ByVal Zeichenflaeche As Drawing.Graphics, ByVal Stelle As Drawing.Point)

            Dim g As Drawing.Size = Me.Groesse
            ' A minimum of 2 pixels keeps the circle visible even when Groesse was set to zero.
            Dim w As Integer = Math.Max(2, g.Width)
            Dim h As Integer = Math.Max(2, g.Height)


            Using pinsel As New Drawing.SolidBrush(Farbe)
                Zeichenflaeche.FillEllipse(pinsel, Stelle.X - w \ 2, Stelle.Y - h \ 2, w, h)		' Ellipse selbst
            End Using
        End Sub

        Private Sub ZeichneKreuz(ByVal Zeichenflaeche As Drawing.Graphics, ByVal Stelle As Drawing.Point)

            Const w As Integer = KreuzArm
            Const h As Integer = KreuzLuecke

            Using stift As New Drawing.Pen(Me.Farbe, 2.0F)
                ' Each arm runs from 3 to 11 pixels from the centre, leaving the centre itself
                ' uncovered.
                Zeichenflaeche.DrawLine(stift, Stelle.X - w, Stelle.Y, Stelle.X - h, Stelle.Y)
                Zeichenflaeche.DrawLine(stift, Stelle.X + h, Stelle.Y, Stelle.X + w, Stelle.Y)
                Zeichenflaeche.DrawLine(stift, Stelle.X, Stelle.Y - w, Stelle.X, Stelle.Y - h)
                Zeichenflaeche.DrawLine(stift, Stelle.X, Stelle.Y + h, Stelle.X, Stelle.Y + w)
            End Using
        End Sub

        Private Sub ZeichnePfeil(ByVal Zeichenflaeche As Drawing.Graphics, ByVal Stelle As Drawing.Point)

            Dim spitze() As Drawing.Point
            ' The tip is at the position, the rear corners are 14 pixels above at ±6, and the
            ' notch is 10 pixels above.
            spitze = {New Drawing.Point(Stelle.X, Stelle.Y), New Drawing.Point(Stelle.X - 6, Stelle.Y - NadelBreite), New Drawing.Point(Stelle.X, Stelle.Y - 10), New Drawing.Point(Stelle.X + 6, Stelle.Y - NadelBreite)}

            Using pinsel As New Drawing.SolidBrush(Farbe)
                Zeichenflaeche.FillPolygon(pinsel, spitze)	' Pfeil selbst
            End Using
            Using rand As New Drawing.Pen(Drawing.Color.FromArgb(160, Drawing.Color.Black))
                Zeichenflaeche.DrawPolygon(rand, spitze)	' Rand des Pfeils
            End Using
        End Sub

        ''' <summary>
        ''' Prüft ob Position innerhalb der Figur liegt.
        ''' </summary>
        ''' <param name="Stelle">Bildposition des Ziels in Pixel</param>
        ''' <param name="Gesucht">Die gesuchte Koordinate</param>
        ''' <returns></returns>
        Public Function Trifft(ByVal Stelle As System.Drawing.Point, ByVal Gesucht As System.Drawing.Point) As Boolean

            Dim r As Drawing.Rectangle

            ' An invisible marker never reports a hit.
            If Not Me.IstSichtbar Then Return False
            Dim g As Drawing.Size = Me.Groesse
            Dim b As Drawing.Image = Me.WirksamesBild()
            If b IsNot Nothing Then
                Dim rg As Drawing.Point = Me.VersatzFuer(b)
                ' The hit box comes from Versatz and Groesse, where Groesse is the image size
                ' unless it was set explicitly.
                r = New Drawing.Rectangle(Stelle.X + rg.X, Stelle.Y + rg.Y, g.Width, g.Height)
            Else
                ' Cross and circle are centred on the position, the circle at Groesse as drawn;
                ' for pins and arrows the box lies entirely above it.
                If _Art = Nadelart.Kreis Then
                    r = New Drawing.Rectangle(Stelle.X - g.Width \ 2, Stelle.Y - g.Height \ 2, g.Width, g.Height)
                ElseIf Me.SitztMittig Then
                    r = New Drawing.Rectangle(Stelle.X - Me.Breite \ 2, Stelle.Y - Me.Hoehe \ 2, Me.Breite, Me.Hoehe)
                Else
                    r = New Drawing.Rectangle(Stelle.X - Me.Breite \ 2, Stelle.Y - Me.Hoehe, Me.Breite, Me.Hoehe)
                End If
            End If
            Return r.Contains(Gesucht)
        End Function

    End Class	' End Markierung

    ''' <summary>
    ''' Eine Vieleckzeichnung aus Positionen als Umriss und Löcher
    ''' </summary>
    Public Class Vieleck

        Public Sub New()

            Me.Name = ""
            ' The default fill is semi-transparent (alpha 60) so the map remains visible
            ' underneath.
            Me.Fuellfarbe = System.Drawing.Color.FromArgb(60, System.Drawing.Color.SteelBlue)
            Me.Linienfarbe = System.Drawing.Color.SteelBlue
            Me.Linienstaerke = 2
            Me.Linienart = DashStyle.Solid
            Me.IstGefuellt = True
            Me.IstSichtbar = True
            Me.NimmtTreffer = True
        End Sub
        Public Sub New(ByVal Punkte As IEnumerable(Of PunktLatLng))
            Me.New()
            ' If Punkte is Nothing, the outline stays empty, so nothing is drawn and Enthaelt
            ' returns False.
            If Punkte IsNot Nothing Then Me.Punkte.AddRange(Punkte)
        End Sub
        Public Sub New(ByVal Punkte As IEnumerable(Of PunktLatLng), ByVal Name As String)
            Me.New()
            If Punkte IsNot Nothing Then Me.Punkte.AddRange(Punkte)
            ' A Nothing name is stored as "".
            Me.Name = If(Name, "")
        End Sub


        ''' <summary>
        ''' Die Ecken des Umrisses. Wird automatisch geschlossen,
        ''' d. h. der erste Punkt muss nicht wiederholt werden.
        ''' </summary>
        Public ReadOnly Property Punkte As New Collections.Generic.List(Of PunktLatLng)

        ''' <summary>
        ''' Liste von Löchern. Jeder Eintrag wird als eigenständiges Vieleck behandelt.
        ''' </summary>
        Public ReadOnly Property Loecher As New Collections.Generic.List(Of Collections.Generic.List(Of PunktLatLng))

        Public Property Name As String
        Public Property Tag As Object

        Public Property Fuellfarbe As Drawing.Color
        Public Property Linienfarbe As Drawing.Color
        Public Property Linienstaerke As Single
        Public Property Linienart As DashStyle
        Public Property Fuellung As Drawing.Brush
        Public Property IstGefuellt As Boolean
        Public Property IstSichtbar As Boolean

        Public Property NimmtTreffer As Boolean	 '13.06.2012


        ''' <summary>
        ''' Zeichnen auf das Grafikobjekt
        ''' </summary>
        ''' <param name="Zeichenflaeche">Zum Zeichnen</param>
        ''' <param name="Umrechnung">Umrechnung einer Position in Bildpunkte der Zeichenfläche</param>
        Public Overridable Sub Zeichne(ByVal Zeichenflaeche As Drawing.Graphics, ByVal Umrechnung As Func(Of PunktLatLng, Drawing.Point))

            If Not Me.IstSichtbar OrElse Zeichenflaeche Is Nothing OrElse Umrechnung Is Nothing Then Return

            'Bildposition umwandeln und in der Zeichenfläche zeichnen
            If Me.Punkte.Count < 3 Then Return

            Using weg As New GraphicsPath
                weg.AddPolygon(AlsBildpunkte(Me.Punkte, Umrechnung))
                For Each l As Collections.Generic.List(Of PunktLatLng) In Me.Loecher
                    ' Holes that are Nothing or have fewer than 3 corners are skipped and not
                    ' drawn.
                    If l Is Nothing OrElse l.Count < 3 Then Continue For
                    weg.AddPolygon(AlsBildpunkte(l, Umrechnung))
                Next
                ' With Alternate, areas covered by an even number of rings stay unfilled, which
                ' leaves the holes open.
                weg.FillMode = FillMode.Alternate

                If Me.IstGefuellt Then
                    ' A Fuellung brush is used as given and is not disposed here; a Fuellfarbe
                    ' brush is created and disposed on every call.
                    If Me.Fuellung IsNot Nothing Then
                        Zeichenflaeche.FillPath(Me.Fuellung, weg)
                    Else
                        Using pin As New Drawing.SolidBrush(Me.Fuellfarbe)
                            Zeichenflaeche.FillPath(pin, weg)
                        End Using
                    End If
                End If

                ' The outline is drawn after the fill so it lies on top, and hole edges are
                ' outlined as well.
                Using stift As New Drawing.Pen(Me.Linienfarbe, Me.Linienstaerke)
                    stift.DashStyle = Me.Linienart
                    Zeichenflaeche.DrawPath(stift, weg)
                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Prüft ob Position einer Koordinate im Vieleck liegt.
        ''' </summary>
        ''' <param name="Punkt">Die gesuchte Koordinate</param>
        ''' <returns></returns>
        Public Function Enthaelt(ByVal Punkt As PunktLatLng) As Boolean

            ' An invisible polygon never contains a point.
            If Not Me.IstSichtbar Then Return False
            If Not LiegtInnerhalb(Me.Punkte, Punkt) Then Return False
            For Each l As Collections.Generic.List(Of PunktLatLng) In Me.Loecher
                ' A point lying in any single hole is excluded.
                If LiegtInnerhalb(l, Punkt) Then Return False
            Next
            Return True

        End Function

        ''' <summary>
        ''' Ob der Punkt innerhalb des Umrisses liegt. Enthält KEINE Prüfung auf Löcher
        ''' </summary>
        ''' <param name="Umriss">Eine Reihe von Koordinaten, Linie wird automatisch geschlossen</param>
        ''' <param name="Punkt">Die gesuchte Koordinate</param>
        ''' <returns>True wenn innerhalb</returns>
        ''' <remarks>Ray casting algorithm: https://de.wikipedia.org/wiki/Punkt-in-Polygon-Test_nach_Jordan</remarks>
        Private Shared Function LiegtInnerhalb(ByVal Umriss As Collections.Generic.List(Of PunktLatLng), ByVal Punkt As PunktLatLng) As Boolean
            ' Fewer than 3 corners encloses nothing, so a degenerate hole never excludes a point.
            If Umriss Is Nothing OrElse Umriss.Count < 3 Then Return False
            Dim rg As Boolean = False
            ' j trails i and starts at the last corner, so the edge from the last corner back to
            ' the first closes the ring without repeating the first point.
            Dim j As Integer = Umriss.Count - 1
            For i As Integer = 0 To Umriss.Count - 1
                Dim pi As PunktLatLng = Umriss(i)
                Dim pj As PunktLatLng = Umriss(j)
                ' An edge counts only if it straddles the point's latitude. The strict comparison
                ' counts a vertex lying exactly on that latitude as above, so a ray through a
                ' vertex is counted once. Horizontal edges never get here, so the division below
                ' never divides by zero.
                If (pi.Lat > Punkt.Lat) <> (pj.Lat > Punkt.Lat) Then
                    ' This is the longitude where the edge crosses the point's latitude. For
                    ' example, an edge from (Lat 0, Lng 0) to (Lat 10, Lng 10) tested at Lat 5
                    ' gives s = 5.
                    Dim s As Double = (pj.Lng - pi.Lng) * (Punkt.Lat - pi.Lat) / (pj.Lat - pi.Lat) + pi.Lng
                    ' Each crossing east of the point flips the result, so an odd count means
                    ' inside. Lat and Lng are treated as plain plane coordinates.
                    If Punkt.Lng < s Then rg = Not rg
                End If
                j = i
            Next
            Return rg
        End Function

        ''' <summary>
        ''' Die Punkte eines Weges in Bildkoordinaten
        ''' </summary>
        ''' <param name="Umriss">Punktereihe in Lokation</param>
        ''' <param name="Umrechnung">Umrechnung Lokation nach Bild</param>
        ''' <returns>Eine Reihe von Punkten</returns>
        Protected Shared Function AlsBildpunkte(ByVal Umriss As Collections.Generic.List(Of PunktLatLng), ByVal Umrechnung As Func(Of PunktLatLng, Drawing.Point)) As Drawing.Point()
            ' Produces exactly one screen point per position. Zeichne only passes rings that have
            ' at least 3 points.
            Dim rg(Umriss.Count - 1) As Drawing.Point
            For i As Integer = 0 To Umriss.Count - 1
                rg(i) = Umrechnung(Umriss(i))
            Next
            Return rg
        End Function

    End Class	' End Vieleck

End Namespace
