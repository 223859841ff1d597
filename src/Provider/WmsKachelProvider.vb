Imports System.IO
Imports System.Text
Imports NORNERIO.Standard.WebTile.Geometrie

Namespace Provider
    ''' <summary>
    ''' Kachelprovider für einen WMS-Dienst (OGC Web Map Service).
    ''' Jede Kachel wird mit einer GetMap-Abfrage abgerufen, Zusatzebenen werden darübergelegt.
    ''' </summary>
    Partial Public NotInheritable Class WmsKachelProvider
        Inherits WebTileProvider

        Private ReadOnly _Kennung As Guid
        Private ReadOnly _Name As String
        Private ReadOnly _Projektion As Projektion.WmtsProjektion
        Private _Grundanschrift As String = ""
        Private _Ebene As String = ""
        ''' <summary>
        ''' Mehrere Zusatzebenen, sie werden mit Überdecken in der angegebenen Reihenfolge auf die Kachel gezeichnet.
        ''' </summary>
        Private _Zusatzebenen As String = ""
        Private _Koordinatensystem As String = ""
        Private _Format As String = "image/jpeg"
        Private _Darstellung As String = ""
        Private _Durchsichtig As Boolean = False
        ''' <summary>
        ''' Eine Farbe als Win32-Farbwert, die beim Zusammenlegen durchsichtig wird.
        ''' 0 = keine Farbe ist durchlässig, eine Zusatzebene überdeckt alles.
        ''' </summary>
        Private _Freifarbe As Integer = 0
        ''' <summary>
        ''' Durchsichtige Farbe für die Zusatzebenen. Bei 0 gilt die Freifarbe.
        ''' </summary>
        Private _FreifarbeZusatz As Integer = 0

        Public Sub New(Kennung As Guid, Name As String, Projektion As Projektion.WmtsProjektion)
            _Kennung = Kennung
            _Name = Name
            _Projektion = Projektion
        End Sub

        Public Overrides ReadOnly Property Kennung As Guid
            Get
                Return _Kennung
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Projektion As Projektion.Projektion
            Get
                Return _Projektion
            End Get
        End Property
        ''' <summary>
        ''' Grundanschrift des WMS-Dienstes einschließlich Fragezeichen und fester Abfrageteile.
        ''' Fehlt ein abschließendes &amp;, wird es beim Abruf angehängt.
        ''' </summary>
        Public Property Grundanschrift As String
            Get
                Return _Grundanschrift
            End Get
            Set(value As String)
                _Grundanschrift = value
            End Set
        End Property

        ''' <summary>
        ''' Name der Darstellungsebene, die vom WMS-Server abzurufen ist.
        ''' </summary>
        Public Property Ebene As String
            Get
                Return _Ebene
            End Get
            Set(value As String)
                _Ebene = value
            End Set
        End Property

        ''' <summary>
        ''' Namen der Darstellungsebenen, die zusätzlich vom WMS-Server abzurufen sind.
        ''' Mehrere werden mit Komma getrennt.
        ''' Die Zusatzebenen werden über die Unterste gezeichnet.
        ''' </summary>
        Public Property Zusatzebenen As String
            Get
                Return _Zusatzebenen
            End Get
            Set(value As String)
                _Zusatzebenen = value
            End Set
        End Property

        ''' <summary>
        ''' Bezeichnung des abgefragten Koordinatensystems, z.B. CRS:84.
        ''' </summary>
        Public Property Koordinatensystem As String
            Get
                Return _Koordinatensystem
            End Get
            Set(value As String)
                _Koordinatensystem = value
            End Set
        End Property
        ''' <summary>
        ''' Dateiformat, z.B. image/jpeg.
        ''' </summary>
        Public Property Format As String
            Get
                Return _Format
            End Get
            Set(value As String)
                _Format = value
            End Set
        End Property

        Public Property Darstellung As String
            Get
                Return _Darstellung
            End Get
            Set(value As String)
                _Darstellung = value
            End Set
        End Property

        Public Property Durchsichtig As Boolean
            Get
                Return _Durchsichtig
            End Get
            Set(value As Boolean)
                _Durchsichtig = value
            End Set
        End Property

        ''' <summary>
        ''' Die Farbe kann beim Zusammenlegen mehrerer Kacheln übereinander durchscheinen.
        ''' </summary>
        Public Property Freifarbe As Integer
            Get
                Return _Freifarbe
            End Get
            Set(value As Integer)
                _Freifarbe = value
            End Set
        End Property

        ''' <summary>
        ''' Die Farbe der Zusatzebenen kann beim Zusammenlegen durchscheinen.
        ''' </summary>
        Public Property FreifarbeZusatz As Integer
            Get
                Return _FreifarbeZusatz
            End Get
            Set(value As Integer)
                _FreifarbeZusatz = value
            End Set
        End Property

        Private _MinZoom As Integer = 0
        Public Overrides ReadOnly Property MinZoom As Integer
            Get
                Return _MinZoom
            End Get
        End Property

        Private _MaxZoom As Integer = 18
        Public Overrides ReadOnly Property MaxZoom As Integer
            Get
                Return _MaxZoom
            End Get
        End Property
        ''' <summary>
        ''' Zoomstufen sind mit den Spezifikationen der genutzten Kartendienste zu kontrollieren.
        ''' </summary>
        Public Sub SetzeZoomstufen(Kleinste As Integer, Groesste As Integer)
            _MinZoom = Kleinste
            _MaxZoom = Groesste
        End Sub

        Private _LetzterAbrufVerweigert As Boolean = False
        Public ReadOnly Property LetzterAbrufVerweigert() As Boolean
            Get
                Return _LetzterAbrufVerweigert
            End Get
        End Property

        Private _LetzteMeldung As String = ""
        Public ReadOnly Property LetzteMeldung() As String
            Get
                Return _LetzteMeldung
            End Get
        End Property

        Private _LetzteAnschrift As String = ""
        Public ReadOnly Property LetzteAnschrift() As String
            Get
                Return _LetzteAnschrift
            End Get
        End Property

        Public Overrides Function KachelAnschrift(Kachel As KachelPunkt, Zoom As Integer) As String
            Dim Anschrift = Anfrage(Kachel, Zoom, Ebene)
            ' Only the base layer address is kept. Extra layer requests call Anfrage directly and
            ' leave LetzteAnschrift unchanged.
            _LetzteAnschrift = Anschrift
            Return Anschrift
        End Function

        Private Function Anfrage(Kachel As KachelPunkt, Zoom As Integer, Ebene As String) As String
            Dim Links As Double
            Dim Unten As Double
            Dim Rechts As Double
            Dim Oben As Double
            ' A blank base address gives "" as the tile address, and that "" is also stored as
            ' LetzteAnschrift.
            If Grundanschrift.Trim() = "" Then Return ""

            _Projektion.MeterRechteck(Kachel, Zoom, Links, Unten, Rechts, Oben)

            Dim KachelGroesze As Long = _Projektion.KachelGroesse.Breite

            Dim s As New StringBuilder()

            s.Append(Grundanschrift)
            ' A base address like "...?SERVICE=WMS&VERSION=1.3.0" gets "&" appended. One already
            ' ending in "&" is used as given.
            If Not Grundanschrift.EndsWith("&") Then s.Append("&")

            s.Append("REQUEST=GetMap&")
            s.Append("LAYERS=").Append(Ebene).Append("&")

            ' BBOX: geographischer Ausschnitt der Kachel.
            ' Normale Achsenfolge: links,unten,rechts,oben.
            ' Bei gedrehten Achsen (siehe AchsenGedreht) unten,links,oben,rechts.
            s.Append("BBOX=")
            ' Axis order flips only for WMS 1.3 with a degree-based projection and a system other
            ' than CRS:84. The Trim and ToUpperInvariant mean "crs:84" also keeps the normal
            ' order.
            If AchsenGedreht() Then
                s.Append(Zahl(Unten)).Append(",")      ' y_min
                s.Append(Zahl(Links)).Append(",")      ' x_min
                s.Append(Zahl(Oben)).Append(",")       ' y_max
                s.Append(Zahl(Rechts)).Append("&")     ' x_max
            Else
                s.Append(Zahl(Links)).Append(",")      ' x_min
                s.Append(Zahl(Unten)).Append(",")      ' y_min
                s.Append(Zahl(Rechts)).Append(",")     ' x_max
                s.Append(Zahl(Oben)).Append("&")       ' y_max
            End If

            ' WIDTH and HEIGHT both use Breite, so the request is always square, e.g. 256 gives
            ' WIDTH=256&HEIGHT=256.
            s.Append("WIDTH=").Append(KachelGroesze.ToString(Globalization.CultureInfo.InvariantCulture)).Append("&")
            s.Append("HEIGHT=").Append(KachelGroesze.ToString(Globalization.CultureInfo.InvariantCulture)).Append("&")
            s.Append("FORMAT=").Append(Format).Append("&")

            ' WMS 1.3.0 erwartet "CRS=", WMS 1.1.1 "SRS=".
            If IstFassung13() Then s.Append("CRS=").Append(Koordinatensystem).Append("&")
            ' If the base address contains neither "version=1.3" nor "version=1.1", neither CRS
            ' nor SRS is sent.
            If IstFassung11() Then s.Append("SRS=").Append(Koordinatensystem).Append("&")

            ' TRANSPARENT is the last parameter without a trailing &, so the optional STYLES part
            ' starts with its own &.
            s.Append("TRANSPARENT=").Append(If(Durchsichtig, "True", "False"))

            ' STYLES is left out entirely when Darstellung is blank.
            If Darstellung.Trim() <> "" Then s.Append("&STYLES=").Append(Darstellung.Trim())

            Return s.ToString()
        End Function

        ''' <summary>
        ''' Ist die Anschrift auf die Version WMS-1.3.0 gesetzt?
        ''' </summary>
        Private Function IstFassung13() As Boolean
            Return Grundanschrift.ToLowerInvariant().Contains("version=1.3")
        End Function

        ''' <summary>
        ''' Ist die Anschrift auf die Version WMS-1.1.1 gesetzt?
        ''' </summary>
        Private Function IstFassung11() As Boolean
            Return Grundanschrift.ToLowerInvariant().Contains("version=1.1")
        End Function

        ''' <summary>
        ''' Bei WMS 1.3.0 und einem Gradnetz-Koordinatensystem außer CRS:84
        ''' wird die BBOX in gedrehter Achsenfolge angegeben.
        ''' </summary>
        Private Function AchsenGedreht() As Boolean
            If Not IstFassung13() Then Return False
            If _Projektion Is Nothing OrElse Not _Projektion.IstGradnetz Then Return False

            Return Not Koordinatensystem.Trim().ToUpperInvariant().StartsWith("CRS:84")
        End Function

        Private Shared Function Zahl(Wert As Double) As String
            ' "R" gives a round-trip value with a decimal point in every culture, e.g. 7.5 becomes
            ' "7.5", not "7,5" under German settings.
            Return Wert.ToString("R", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function HoleKachel(Kachel As KachelPunkt, Zoom As Integer) As Byte()
            Dim Meldung = ""
            Dim Abbruch = False

            Dim Rohdaten = Kacheln.KachelAbruf.Hole(KachelAnschrift(Kachel, Zoom),
                                                Verweis, Zugang, Meldung, Abbruch)
            ' These are set before the result is checked, so a failed fetch still leaves its
            ' message. They describe only the base layer.
            _LetzteMeldung = Meldung
            _LetzterAbrufVerweigert = Abbruch
            ' Nothing or zero bytes from the fetch means no tile, and no extra layers are fetched.
            If Rohdaten Is Nothing OrElse Rohdaten.Length = 0 Then Return Nothing
            ' With no extra layers and Freifarbe 0, the bytes are returned unchanged in the
            ' server's format. Otherwise the tile is redrawn and becomes PNG, even when Format is
            ' image/jpeg, so the see-through pixels survive.
            If Zusatzebenen.Trim() = "" AndAlso Freifarbe = 0 Then Return Rohdaten

            Return Zusammenlegen(Rohdaten, Kachel, Zoom)
        End Function

        ''' <summary>
        ''' Zeichnet die unterste Ebene und legt die Zusatzebenen darüber,
        ''' wobei die Freifarben durchscheinen.
        ''' </summary>
        Private Function Zusammenlegen(Unterste As Byte(), Kachel As KachelPunkt, Zoom As Integer) As Byte()
            Dim Unten = Kacheln.KachelAbruf.AlsBild(Unterste)
            ' If the base bytes cannot be decoded as an image, they are returned as fetched.
            If Unten Is Nothing Then Return Unterste

            Try
                ' The canvas takes its size from the base image and uses 32-bit ARGB, so
                ' see-through pixels stay see-through through the PNG save below.
                Using Ausgabe = New Bitmap(Unten.Width, Unten.Height, Imaging.PixelFormat.Format32bppArgb)
                    Using Zeichenflaeche = Graphics.FromImage(Ausgabe)
                        Zeichne(Zeichenflaeche, Unten, Freifarbe)

                        If Zusatzebenen.Trim() <> "" Then
                            ' Layers are drawn in list order, so later names cover earlier ones.
                            ' Empty entries such as "a,,b" are skipped.
                            For Each Ebene As String In Zusatzebenen.Split(","c)
                                If Ebene.Trim() = "" Then Continue For

                                Dim Anschrift As String = Anfrage(Kachel, Zoom, Ebene.Trim())
                                ' These locals take the current Verweis and Zugang for each extra
                                ' layer request.
                                Dim Verweis As String = Me.Verweis
                                Dim Zugang As Kacheln.Zugangsdaten = Me.Zugang
                                Dim ROH As Byte()
                                Dim BILD As Image
                                Dim Meldung = ""
                                Dim Abbruch = False

                                ' A refused or empty fetch of an extra layer is skipped silently.
                                ' Its message and refusal flag are not kept in LetzteMeldung or
                                ' LetzterAbrufVerweigert.
                                ROH = Kacheln.KachelAbruf.Hole(Anschrift, Verweis, Zugang, Meldung, Abbruch)
                                If ROH Is Nothing OrElse ROH.Length = 0 Then Continue For

                                BILD = Kacheln.KachelAbruf.AlsBild(ROH)
                                If BILD Is Nothing Then Continue For
                                Try
                                    ' A FreifarbeZusatz of 0 falls back to Freifarbe. With
                                    ' Freifarbe = &HFFFFFF and FreifarbeZusatz = 0, white also
                                    ' disappears from every extra layer.
                                    Zeichne(Zeichenflaeche, BILD, If(FreifarbeZusatz <> 0, FreifarbeZusatz, Freifarbe))
                                Finally
                                    BILD.Dispose()
                                End Try
                            Next
                        End If
                    End Using

                    Using Speicher = New MemoryStream()
                        Ausgabe.Save(Speicher, Imaging.ImageFormat.Png)
                        Return Speicher.ToArray()
                    End Using
                End Using
            Catch
                ' Any failure while drawing or saving returns the original base bytes and drops
                ' all extra layers already drawn.
                Return Unterste
            Finally
                ' Unten is disposed on every path, including the Return inside the Using blocks.
                Unten.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Zeichnet das Bild auf die Zeichenfläche, sodass die Freifarbe durchscheint.
        ''' </summary>
        Private Shared Sub Zeichne(Zeichenflaeche As Graphics, Bild As Image, Freifarbe As Integer)
            If Freifarbe = 0 Then
                Zeichenflaeche.DrawImage(Bild, 0, 0, Bild.Width, Bild.Height)
            Else
                ' Only a Bitmap can be made see-through here. Any other image is drawn fully
                ' opaque.
                Dim Bitbild = TryCast(Bild, Bitmap)
                If Bitbild Is Nothing Then
                    Zeichenflaeche.DrawImage(Bild, 0, 0, Bild.Width, Bild.Height)
                Else
                    ' FromWin32 reads the value as 0x00BBGGRR, so &H0000FF is red and &HFFFFFF is
                    ' white. Because 0 means "no colour", black can never be made see-through.
                    ' MakeTransparent changes this bitmap itself.
                    Bitbild.MakeTransparent(Drawing.ColorTranslator.FromWin32(Freifarbe))
                    Zeichenflaeche.DrawImage(Bitbild, 0, 0, Bitbild.Width, Bitbild.Height)
                End If
            End If
        End Sub

    End Class

End Namespace
