#Region "Imports"
Imports Microsoft.VisualBasic
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Kacheln
Imports NORNERIO.Standard.WebTile.Provider
Imports NORNERIO.Standard.WebTile.Projektion
Imports WinForms = System.Windows.Forms
Imports Drawing = System.Drawing
Imports Drawing2D = System.Drawing.Drawing2D
#End Region

Namespace Steuerung

    ''' <summary>
    ''' Darstellung auf der Zeichenfläche
    ''' </summary>
    Partial Public Class WebTileViewer
        Inherits WinForms.Control

#Region "Daten"
        ''' <summary>
        ''' Kartengrundlage. Konkreter Kartendienst
        ''' </summary>
        Private _Dienst As WebTileProvider
        ''' <summary>
        ''' Kartengrundlage. Kachelverwalter
        ''' </summary>
        Private _Verwalter As New Kachelverwalter()
        ''' <summary>
        ''' Kartenrahmen. Position
        ''' </summary>
        Private _Position As New PunktLatLng(51.05, 13.74)
        ''' <summary>
        ''' Kartenrahmen. Zoom
        ''' </summary>
        Private _Zoom As Integer = 8
        ''' <summary>
        ''' Kartenrahmen. Mindest-Zoom
        ''' </summary>
        Private _MinZoom As Integer = 0
        ''' <summary>
        ''' Kartenrahmen. Höchst-Zoom
        ''' </summary>
        Private _MaxZoom As Integer = 19
        ''' <summary>
        ''' Kartenrahmen. Gitter anzeigen
        ''' </summary>
        Private _KachelgitterZeigen As Boolean = False
        ''' <summary>
        ''' Pixelkoordinate der Kartenmitte in der aktuellen Zoomstufe
        ''' </summary>
        Private _Mitte As KachelPunkt
        ''' <summary>
        ''' Merkmal, ob dieses Steuerelement gezogen wird
        ''' </summary>
        Private _ZiehtGerade As Boolean = False
        ''' <summary>
        ''' Ausgangspunkt beim Ziehen der Karte
        ''' </summary>
        Private _ZiehStart As Drawing.Point
        ''' <summary>
        ''' Mittelpunkt beim Ziehestart
        ''' </summary>
        Private _ZiehStartMitte As KachelPunkt
        ''' <summary>
        ''' Merkmal, ob während des Ziehens tatsächlich verschoben wurde.
        ''' So muss nach dem Ziehen nicht geklickt/geöffnet werden.
        ''' </summary>
        Private _HatGezogen As Boolean = False

        ''' <summary>
        ''' Bereits beantragte Kachelnamen in der Warteschlange
        ''' </summary>
        Private ReadOnly _Ausstehend As New HashSet(Of String)
        ''' <summary>
        ''' Eine Sperre für Zugriffe auf die ausstehenden Kacheln
        ''' </summary>
        Private ReadOnly _Sperre As New Object()
        ''' <summary>
        ''' Solche Kacheln, die nicht zu holen waren.
        ''' Da ja wahrscheinlich nicht vorhanden, soll da nicht ständig
        ''' noch mal nachgefragt werden.
        ''' </summary>
        Private ReadOnly _Vergeblich As New HashSet(Of String)
        ''' <summary>
        ''' Vergebliche Kachelnamen können auch in größerer Liste aufgelaufen sein, vor allem,
        ''' wenn man kein Netz hat. Bei mehr als dieser Menge an vergeblichen wird die Liste gelöscht.
        ''' </summary>
        Private Const cVergeblichHoechstens As Integer = 4000

        ''' <summary>
        ''' Vollbildgröße als Grafikdatei
        ''' </summary>
        Private _Vollbild As Drawing.Image = Nothing
        ''' <summary>
        ''' Ausschnitt des Vollbildes
        ''' </summary>
        Private _Vollbild_Ausschnitt As RechteckLatLng? = Nothing
        ''' <summary>
        ''' Kennung des Kartendienstes, von dem das Vollbild geholt wurde
        ''' </summary>
        Private _Vollbild_Kennung As Guid = Guid.Empty
        ''' <summary>
        ''' aktuell beauftragter Ausschnitt des Vollbildes
        ''' </summary>
        Private _VollbildAnforderung_Ausschnitt As RechteckLatLng? = Nothing
        ''' <summary>
        ''' aktuell beauftragte Breite des Vollbildes
        ''' </summary>
        Private _VollbildAnforderung_Breite As Integer = 0
        ''' <summary>
        ''' aktuell beauftragte Höhe des Vollbildes
        ''' </summary>
        Private _VollbildAnforderung_Hoehe As Integer = 0
        ''' <summary>
        ''' Kennung des beauftragten Kartendienstes
        ''' </summary>
        Private _VollbildAnforderung_Kennung As Guid = Guid.Empty
        ''' <summary>
        ''' Wenn <c>True</c> wird gerade das Vollbild geholt.
        ''' Dabei sollte nicht zum Holen aufgerufen sein.
        ''' </summary>
        Private _VollbildHolenLaeuft As Boolean = False

        ''' <summary>
        ''' Anzahl der beim letzten Zeichnen sichtbaren Kacheln
        ''' </summary>
        Private _SichtbareKacheln As Integer = 0

        ''' <summary>
        ''' Eigenschaft - Löschnummer 
        ''' </summary>
        Private _Generation As Integer = 0

        ''' <summary>
        ''' Zähler für ausgesetztes Zeichnen
        ''' </summary>
        Private _Aussetzer As Integer = 0

        ''' <summary>
        ''' Anzahl gröberer Stufen, in denen nach Ersatzkacheln gesucht wird
        ''' </summary>
        Private Const Stufenvorrat As Integer = 4
        ''' <summary>
        ''' Erlaubte Abweichung in Pixeln beim Ausschnitt einer Ersatzkachel
        ''' </summary>
        Private Const Randtoleranz As Integer = 2
        ''' <summary>
        ''' Abstand der Leisten vom Rand
        ''' </summary>
        Private Const Randabstand As Integer = 6
        ''' <summary>
        ''' Höhe der Leisten am unteren Rand
        ''' </summary>
        Private Const Leistenhoehe As Integer = 18
        ''' <summary>
        ''' Breite der Messstrecke für den Maßstab
        ''' </summary>
        Private Const Balkenbreite As Integer = 100
#End Region

#Region "Ereignisse"
        ''' <summary>
        ''' Veränderung der Zoomstufe
        ''' </summary>
        Public Event ZoomGeaendert As ZoomGeaendertEventHandler
        ''' <summary>
        ''' Noch vor dem Anzeigen der Komponenten auf der Karte.
        ''' Und nach dem Zeichen des Hintergrundes
        ''' </summary>
        Public Event GrundbildZeichnen As GrundbildZeichnenEventHandler

        ''' <summary>
        ''' Die Karte wurde gezogen
        ''' </summary>
        Public Event KarteGezogen As KarteGezogenEventHandler
        ''' <summary>
        ''' Das Laden von Kacheln hat begonnen
        ''' </summary>
        Public Event LadenBegonnen As LadenBegonnenEventHandler
        ''' <summary>
        ''' Alle ausstehenden Kacheln sind geladen
        ''' </summary>
        Public Event LadenBeendet As LadenBeendetEventHandler

        ' Die gehörenden Methoden sind OnMouseClick
        ' denn so werden sie bei einem Klick ausgelöst. 
        ''' <summary>
        ''' Die Maus klickt auf eine Markierung
        ''' </summary>
        Public Event MarkierungGeklickt As MarkierungGeklicktEventHandler
        ''' <summary>
        ''' Die Maus ist in den Bereich der Markierung eingetreten
        ''' </summary>
        Public Event MarkierungBetreten As MarkierungBetretenEventHandler
        ''' <summary>
        ''' Die Maus hat die Markierung verlassen
        ''' </summary>
        Public Event MarkierungVerlassen As MarkierungVerlassenEventHandler
        ''' <summary>
        ''' Die Maus klickt in ein Vieleck
        ''' </summary>
        Public Event VieleckGeklickt As VieleckGeklicktEventHandler
        ''' <summary>
        ''' Die Maus ist innerhalb eines Vielecks gekommen
        ''' </summary>
        Public Event VieleckBetreten As VieleckBetretenEventHandler
        ''' <summary>
        ''' Die Maus hat ein Vieleck verlassen
        ''' </summary>
        Public Event VieleckVerlassen As VieleckVerlassenEventHandler
        ''' <summary>
        ''' Die Maus klickt in die Nähe eines Linienzuges
        ''' </summary>
        Public Event LinienzugGeklickt As LinienzugGeklicktEventHandler
        ''' <summary>
        ''' Die Maus ist in den Bereich des Linienzuges getreten
        ''' </summary>
        Public Event LinienzugBetreten As LinienzugBetretenEventHandler
        ''' <summary>
        ''' Die Maus hat die Reichweite eines Linienzuges verlassen
        ''' </summary>
        Public Event LinienzugVerlassen As LinienzugVerlassenEventHandler

        ' Vollbild
        ''' <summary>
        ''' Veraltetes Vollbild entsorgt
        ''' </summary>
        Public Event VollbildUnbrauchbar As VollbildUnbrauchbarEventHandler
#End Region

#Region "Aktuell sichtbare Kacheln ?"
        ''' <summary>
        ''' Eigenschaft - Anzahl der beim letzten Zeichnen sichtbaren Kacheln.
        ''' Dient dazu abzufragen, ob nach einem Vorgang alle sichtbaren Kacheln vorhanden sind.
        ''' </summary>
        ''' <remarks>
        ''' Für Vollbilder wird <c>0</c> geliefert
        ''' </remarks>
        Public ReadOnly Property SichtbareKacheln As Integer
            Get
                ' Bei Vollbild
                If _Dienst IsNot Nothing AndAlso _Dienst.LiefertVollbild Then
                    ' Nothing converts to 0 for an Integer result.
                    Return Nothing
                Else
                    Return _SichtbareKacheln
                End If

            End Get
        End Property

        ''' <summary>
        ''' Anzeigetext zur Kachel an der angezeigten Stelle
        ''' </summary>
        ''' <param name="Ort">der maßgebliche Punkt</param>
        ''' <returns>Kachelbezeichnung</returns>
        Public Function KachelanschriftBei(Optional Ort As PunktLatLng = Nothing) As String

            ' Bei Vollbild nichts
            If _Dienst Is Nothing OrElse _Dienst.LiefertVollbild Then Return ""

            ' Welcher Punkt ?
            Dim oPunkt As PunktLatLng = If(Ort.IstLeer, Position, Ort)

            ' Dieser umrechnen
            Dim oKachel As KachelPunkt = _Dienst.Projektion.NachKachel(_Dienst.Projektion.NachBildpunkt(oPunkt, Zoom))

            ' Bei TMS die Kachel-Y-Achse umdrehen
            If _Dienst.YAchseVonUnten Then
                Dim oKachelgroesse As KachelGroesse = _Dienst.Projektion.KachelRaster(Zoom)
                ' TMS counts rows from the bottom: with a raster height of 8, row 2 from the top
                ' becomes row 5.
                oKachel = New KachelPunkt(oKachel.X, oKachelgroesse.Hoehe - 1 - oKachel.Y)
            End If

            ' Die Kachel anschrift
            Return _Dienst.KachelAnschrift(oKachel, Zoom)

        End Function

#End Region

#Region "Darstellungseigenschaften"

        'Dargestellte Elemente
        ''' <summary>
        ''' Eigenschaft - Massstabsleiste anzeigen
        ''' </summary>
        Public Property MassstabAnzeigen As Boolean = True
        ''' <summary>
        ''' Eigenschaft - auf dem Steuerelement anzuzeigende Texte
        ''' </summary>
        Public Property Anzeigefeld As String = ""
        ''' <summary>
        ''' Eigenschaft - Quellenvermerk des Kartenanbieters anzeigen
        ''' </summary>
        Public Property QuellenvermerkAnzeigen As Boolean = True

        ' Zugeordnete Tasten
        ''' <summary>
        ''' Eigenschaft - Ziehen mit der Maus soll bewegen
        ''' </summary>
        Public Property ZiehenErlaubt As Boolean = True
        ''' <summary>
        ''' Eigenschaft - Taste zum Ziehen des Kartengrundes
        ''' </summary>
        Public Property ZiehTaste As WinForms.MouseButtons = WinForms.MouseButtons.Left
        ''' <summary>
        ''' Eigenschaft - Mausrad soll zoomen
        ''' </summary>
        Public Property MausradZoomt As Boolean = True

        ' Darstellung
        ''' <summary>
        ''' Eigenschaft - Gibt an ob das Kachelgitter angezeigt werden soll
        ''' </summary>
        Public Property KachelgitterZeigen() As Boolean
            Get
                Return _KachelgitterZeigen
            End Get
            Set(value As Boolean)
                ' Only a real change repaints.
                If value = _KachelgitterZeigen Then Return
                _KachelgitterZeigen = value
                Invalidate()
            End Set
        End Property
        ''' <summary>
        ''' Eigenschaft - Pixelversatz der Darstellung gegenüber der Kartenmitte
        ''' </summary>
        Public Property Versatz As Drawing.Point = Drawing.Point.Empty

#End Region

#Region "Kartenebenen und ihre Eigenschaften"
        ''' <summary>
        ''' Eigenschaft - Tabelle der Ebenen
        ''' </summary>
        Public ReadOnly Property Ebenen As New Ebenenliste()
        ''' <summary>
        ''' Eigenschaft - Die Treffertoleranz bei Linienzügen (Pixelmaß)
        ''' </summary>
        Public Property Treffertoleranz As Integer = 4

#End Region

#Region "Layout und Form"
        ''' <summary>
        ''' Konstruktor
        ''' </summary>
        Public Sub New()

            ' Doppelpufferung und eigenes Zeichnen
            Me.SetStyle(WinForms.ControlStyles.AllPaintingInWmPaint _
                        Or WinForms.ControlStyles.UserPaint _
                        Or WinForms.ControlStyles.OptimizedDoubleBuffer _
                        Or WinForms.ControlStyles.ResizeRedraw, True)

            'Hintergrundfarbe
            Me.BackColor = Drawing.Color.FromArgb(240, 240, 240)

            ' Standard Dienst OpenStreetMaps
            Me.Dienst = Kartendienste.OpenStreetMapDe
            '
            AddHandler Me.Ebenen.Geaendert, AddressOf EbenenGeaendert

        End Sub

        ''' <summary>
        ''' Ein Ebenentabelle hat Änderungen vorgenommen 
        ''' </summary>
        Private Sub EbenenGeaendert()
            If Me.IsDisposed Then Return
            ' While painting is suspended, layer changes are ignored rather than queued, and
            ' ZeichnenFortsetzen repaints once. Only layer changes are held back; Position, Zoom
            ' and the other setters still invalidate.
            If _Aussetzer > 0 Then Return
            Me.Invalidate()
        End Sub

        ''' <summary>
        ''' Zeichnung aussetzen um die Zahl mehrerer Anpassungen zu verringern
        ''' Jeder Aufruf erfordert einen Aufruf von <see cref="ZeichnenFortsetzen"/>
        ''' </summary>
        Public Sub ZeichnenAussetzen()
            ' Calls can nest; each one needs its own ZeichnenFortsetzen.
            _Aussetzer += 1
        End Sub

        ''' <summary>
        ''' Zeichnung fortsetzen
        ''' Jeder Aufruf nimmt eine Stufe von <see cref="ZeichnenAussetzen"/> zurück
        ''' </summary>
        ''' <param name="Neuzeichnen">Wenn <c>True</c> wird neugezeichnet, ansonsten nur die Zählung herunter genommen</param>
        Public Sub ZeichnenFortsetzen(Optional Neuzeichnen As Boolean = True)
            ' The count never drops below zero, so an extra ZeichnenFortsetzen does no harm. Only
            ' the call that reaches zero may repaint.
            If _Aussetzer > 0 Then _Aussetzer -= 1
            If _Aussetzer > 0 Then Return
            If Me.IsDisposed Then Return
            If Neuzeichnen Then Me.Invalidate()
        End Sub

        ''' <summary>
        ''' Eigenschaft - Kartendienst
        ''' </summary>
        Public Property Dienst As WebTileProvider
            Get
                Return _Dienst
            End Get
            Set(value As WebTileProvider)
                ' Nichts oder unverändert: nichts tun
                If Value Is Nothing Then Return
                ' Assigning the same instance does nothing. To take over changed settings of the
                ' current service, use RasterErneuern.
                If value Is _Dienst Then Return

                ' soll die bisherige Ausdehnung beibehalten werden ?
                Dim oBisher As RechteckLatLng = Ausschnitt
                ' The extent is read while the old service is still set, because Ausschnitt
                ' projects with _Dienst. Without an old service there is nothing to carry over.
                Dim lWarZuvorAngezeigt As Boolean = (_Dienst IsNot Nothing _
                                                     AndAlso oBisher <> RechteckLatLng.Leer)

                ' Neuen Dienst setzen und seine Ausdehnung uebernehmen
                _Dienst = Value
                ' The zoom is clamped in the field directly, so no ZoomGeaendert fires here;
                ' UebernimmAusschnitt may raise it afterwards through the Zoom property.
                _MinZoom = value.MinZoom
                _MaxZoom = value.MaxZoom
                If _Zoom < _MinZoom Then _Zoom = _MinZoom
                If _Zoom > _MaxZoom Then _Zoom = _MaxZoom

                ' Ggf. vorhandenes Vollbild verwerfen
                VerwirfVollbild()

                ' und darstellen
                BestimmeMitte()
                ' Pending tiles and failures belong to the old service. The generation bump also
                ' stops running jobs from reporting into the new state.
                LeereWarteschlange()
                If lWarZuvorAngezeigt Then UebernimmAusschnitt(oBisher)
                Invalidate()

                ' Bescheid geben
                RaiseEvent KartenartGeaendert()

            End Set
        End Property

        ''' <summary>
        ''' Aktualisiert die Kartenbasis (z.B. Kopfdaten lesen, Konfiguration), ohne das Steuerelement
        ''' zu löschen. Alle Platzierungen bleiben dabei erhalten,
        ''' Kachelbilder werden neu angefragt.
        ''' </summary>
        ''' <param name="Bisher">Ausschnittbegrenzung, die aufrecht erhalten werden soll</param>
        Public Sub RasterErneuern(Bisher As RechteckLatLng)

            ' Ohne Dienst nichts
            If Dienst Is Nothing Then Return

            ' Welche Grenzen
            _MinZoom = Dienst.MinZoom
            ' MaxZoom is first raised to at least MinZoom, so the clamping below always leaves
            ' _Zoom inside the range.
            _MaxZoom = Dienst.MaxZoom
            ' Daraus abzuleiten
            If _MaxZoom < _MinZoom Then _MaxZoom = _MinZoom
            If _Zoom < _MinZoom Then _Zoom = _MinZoom
            If _Zoom > _MaxZoom Then _Zoom = _MaxZoom

            ' Ggf. vorhandenes Vollbild verwerfen
            VerwirfVollbild()

            ' Starte Anzeige
            BestimmeMitte()
            LeereWarteschlange()
            ' An empty Bisher keeps the current position at the clamped zoom.
            If Bisher <> RechteckLatLng.Leer Then UebernimmAusschnitt(Bisher)
            Invalidate()

            ' Bescheid geben
            RaiseEvent KartenartGeaendert()

        End Sub

        ''' <summary>
        ''' Eigenschaft - Kachelverwalter aus übergeordnetem Formular
        ''' </summary>
        Public Property Verwalter As Kachelverwalter
            Get
                Return _Verwalter
            End Get
            Set(value As Kachelverwalter)
                ' Nothing is ignored. The pending set is not cleared, so tiles already queued are
                ' fetched through the new manager and not queued again.
                If Value Is Nothing Then Return
                _Verwalter = value
                Me.Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Eigenschaft - Position der Kartenmitte
        ''' </summary>
        Public Property Position As PunktLatLng
            Get
                Return _Position
            End Get
            Set(value As PunktLatLng)
                ' The position is not checked against the service's valid area, and no event is
                ' raised.
                _Position = value
                BestimmeMitte()
                Invalidate()
            End Set
        End Property
        ''' <summary>
        ''' Eigenschaft - Zoom
        ''' </summary>
        Public Property Zoom As Integer
            Get
                Return _Zoom
            End Get
            Set(value As Integer)

                ' Innerhalb der möglichen Grenzen
                Dim iZoom As Integer = value
                ' The value is clamped before comparing, so a value that clamps to the current
                ' zoom changes nothing and raises no event.
                If iZoom < _MinZoom Then iZoom = _MinZoom
                If iZoom > _MaxZoom Then iZoom = _MaxZoom

                ' Verändert ?
                If iZoom = _Zoom Then Return
                '
                _Zoom = iZoom
                BestimmeMitte()
                LeereWarteschlange()
                Invalidate()
                '
                RaiseEvent ZoomGeaendert()

            End Set
        End Property
        ''' <summary>
        ''' Eigenschaft - Zoomstufenvorrat minimaler Zoom
        ''' </summary>
        Public Property MinZoom As Integer
            Get
                Return _MinZoom
            End Get
            Set(value As Integer)
                _MinZoom = value
                ' This goes through the Zoom property, so ZoomGeaendert fires when the current
                ' zoom is pushed into range. There is no check against MaxZoom.
                If _Zoom < _MinZoom Then Zoom = _MinZoom
            End Set
        End Property
        ''' <summary>
        ''' Eigenschaft - Zoomstufenvorrat maximaler Zoom
        ''' </summary>
        Public Property MaxZoom As Integer
            Get
                Return _MaxZoom
            End Get
            Set(value As Integer)
                _MaxZoom = value
                If _Zoom > _MaxZoom Then Zoom = _MaxZoom
            End Set
        End Property

        ''' <summary>
        ''' Eigenschaft - Der aktuell sichtbare Kartenausschnitt
        ''' </summary>
        Public ReadOnly Property Ausschnitt As RechteckLatLng
            Get
                ' Ohne Dienst oder Fläche kein Ausschnitt
                If _Dienst Is Nothing OrElse Width <= 0 OrElse Height <= 0 Then Return RechteckLatLng.Leer

                ' Ecken oben links und unten rechts
                Dim oLinksOben As PunktLatLng = NachKoordinate(New Drawing.Point(0, 0))
                ' (Width, Height) is the pixel just past the lower-right corner; Versatz is
                ' included through NachKoordinate.
                Dim oRechtsUnten As PunktLatLng = NachKoordinate(New Drawing.Point(Width, Height))
                Return RechteckLatLng.AusKanten(oLinksOben.Lng, oLinksOben.Lat, oRechtsUnten.Lng, oRechtsUnten.Lat)
            End Get
        End Property

        ''' <summary>
        ''' Konvertierung einer Kartenkoordinate in eine Bildschirmposition (= Pixelkoordinate)
        ''' </summary>
        ''' <param name="Punkt">Punkt eingetragen als Kartenkoordinate</param>
        ''' <returns>Stelle, als die Position auf dem Bildschirm</returns>
        Public Function NachBildschirm(Punkt As PunktLatLng) As Drawing.Point

            ' Ohne Dienst nichts
            If _Dienst Is Nothing Then Return Drawing.Point.Empty

            ' Pixelkoordinate
            Dim oPunkt As KachelPunkt = _Dienst.Projektion _
                            .NachBildpunkt(Punkt.Lat, Punkt.Lng, _Zoom)

            ' Pixelkoordinate zentriert bezgl. Kartenmitte
            Return New Drawing.Point(
                    AufBildschirmBegrenzt(oPunkt.X - _Mitte.X + (Width \ 2) + Versatz.X),
                    AufBildschirmBegrenzt(oPunkt.Y - _Mitte.Y + (Height \ 2) + Versatz.Y))

        End Function

        ''' <summary>
        ''' Begrenzt einen Wert auf den von Windows Forms anzeigbaren Bereich. Bei hohen
        ''' Zoomstufen kann der eigentliche Wert weit jenseits der 32-Bit-Grenze liegen.
        ''' </summary>
        ''' <param name="Wert">tatsächlicher Wert</param>
        ''' <returns>Begrenzter Wert</returns>
        Private Shared Function AufBildschirmBegrenzt(Wert As Long) As Integer
            ' 2^30 - 1 (also 1 Stufe Reserve) nach beiden Seiten. Da die Größe schon vorher
            ' skaliert wird ist das ausreichend
            Return CInt(Math.Max(-1073741823, Math.Min(1073741823, Wert)))
        End Function

        ''' <summary>
        ''' Umkehrkonvertierung in eine Kartenkoordinate 
        ''' </summary>
        ''' <param name="X">Pixel-X-Koordinate (Bildschirm)</param>
        ''' <param name="Y">Pixel-Y-Koordinate (Bildschirm)</param>
        ''' <returns>Kartenkoordinate</returns>
        Public Function NachKoordinate(X As Integer, Y As Integer) As PunktLatLng
            Return NachKoordinate(New Drawing.Point(X, Y))
        End Function
        ''' <summary>
        ''' Umkehrkonvertierung einer Pixelkoordinate in eine Kartenkoordinate 
        ''' </summary>
        ''' <param name="Punkt">Koordinate als Bildschirm</param>
        ''' <returns>Kartenkoordinate</returns>
        Public Function NachKoordinate(Punkt As Drawing.Point) As PunktLatLng

            If _Dienst Is Nothing Then Return PunktLatLng.Leer

            ' Pixel ist die Kombi dieser zwei Werte
            Dim lPxX As Long = (_Mitte.X + Punkt.X - (Width \ 2)) - _Versatz.X
            ' This is the inverse of NachBildschirm: Versatz is subtracted here where it is added
            ' there. Long keeps high zoom levels from overflowing.
            Dim lPxY As Long = (_Mitte.Y + Punkt.Y - (Height \ 2)) - _Versatz.Y

            ' Umwandeln
            Return _Dienst.Projektion.NachKoordinate(lPxX, lPxY, _Zoom)

        End Function

        ''' <summary>
        ''' Zeigt das Rechteck in der höchsten Zoomstufe, in die es ganz hineinpasst.
        ''' </summary>
        ''' <param name="Bereich">Eingenommener Raum</param>
        ''' <returns><c>True</c> wenn anpassbar</returns>
        Public Function ZeigeRechteck(Bereich As RechteckLatLng) As Boolean

            ' Geht das überhaupt ?
            If _Dienst Is Nothing OrElse Width <= 0 OrElse Height <= 0 Then Return False

            ' Der Ausschnitt
            Dim oBereich As RechteckLatLng = Bereich.Beschnitten(_Dienst.Gueltig)
            ' The area is clipped to the service's valid area first. If nothing valid remains, the
            ' result is False and the view is unchanged.
            If oBereich = RechteckLatLng.Leer Then Return False

            ' Zoomabgleich in absteigender Zoomfolge prüfen: Die erste passende Stufe wird genommen
            For iStelle As Integer = _MaxZoom To _MinZoom Step -1

                ' Ecken in Pixelkoordinaten
                Dim oOben As KachelPunkt = _Dienst.Projektion.NachBildpunkt(oBereich.Oben, oBereich.Links, iStelle)
                ' Levels are tried from finest to coarsest, so the first one where width and
                ' height fit is the largest zoom showing the whole area.
                Dim oUnten As KachelPunkt = _Dienst.Projektion.NachBildpunkt(oBereich.Unten, oBereich.Rechts, iStelle)

                ' Passt Breite und Höhe ?
                If oOben.X = -10000D OrElse oUnten.X = -10000D Then
                    Continue For
                ElseIf oUnten.X - oOben.X > Width Then
                    Continue For
                ElseIf oUnten.Y - oOben.Y > Height Then
                    Continue For
                End If

                ' Angepasst - also Anpassung umsetzen
                Zoom = iStelle
                ' The centre is the mean of the edges in degrees. Zoom is set first, and Position
                ' then recomputes _Mitte at the new zoom.
                Position = New PunktLatLng(oBereich.Oben - (oBereich.Hoehe / 2), oBereich.Links + (oBereich.Breite / 2))

                ' Erledigt
                Return True

            Next iStelle

            ' Nicht geklappt
            Return False

        End Function
        ''' <summary>
        ''' Übernimmt einen bisherigen Ausschnitt möglichst ähnlich in die Darstellung.
        ''' </summary>
        ''' <param name="Bisher">Begrenzung bisher</param>
        Private Sub UebernimmAusschnitt(Bisher As RechteckLatLng)

            ' Prüfen
            Dim oBisher As RechteckLatLng = Bisher.Beschnitten(_Dienst.Gueltig)
            ' An old view with no overlap with the valid area changes nothing. Otherwise the
            ' middle of the unclipped view is kept while it lies inside the valid area.
            If oBisher = RechteckLatLng.Leer Then Return

            ' Mittelpunkt rechnen
            Dim oMitte As New PunktLatLng(Bisher.Oben - (Bisher.Hoehe / 2),
                                          Bisher.Links + (Bisher.Breite / 2))
            ' Sollte er außerhalb landen, die Mitte des beschnittenen Bereichs nehmen
            If Not _Dienst.Gueltig.Enthaelt(oMitte) Then oMitte = New PunktLatLng(oBisher.Oben - (oBisher.Hoehe / 2),
                                                                                  oBisher.Links + (oBisher.Breite / 2))

            ' Aehnlichste Darstellung suchen
            Zoom = AehnlichsteStufe(Bisher, oMitte)
            ' The zoom is chosen for the middle actually shown, before the position moves there.
            Position = oMitte

        End Sub

        ''' <summary>
        ''' Sucht die vom Winkelmaß her ähnlichste Stufe zur bisherigen Darstellung
        ''' </summary>
        ''' <param name="Bisher">Bisher eingenommener Raum</param>
        ''' <param name="Mitte">Mitte, die angezeigt wird</param>
        ''' <returns>Vom Winkelmaß her ähnlichste Stufe (WGS84)</returns>
        Private Function AehnlichsteStufe(Bisher As RechteckLatLng, Mitte As PunktLatLng) As Integer

            ' Grad/Pixel
            Dim dGradJeBildpunkt As Double = Bisher.Breite / Math.Max(1, Width)
            ' This is the degrees per pixel of the old extent at the current control width;
            ' without a width, the current zoom stays.
            If dGradJeBildpunkt <= 0 Then Return _Zoom

            ' Kandidat und sein Grad/Pixel
            Dim iStufe As Integer = _Zoom
            Dim dGradJePixKandidat As Double = Double.MaxValue

            ' Finden
            For iEbene As Integer = _MinZoom To _MaxZoom
                ' Wie grob ist das da
                Dim dGradJePix As Double = GradJeBildpunkt(Mitte, iEbene)
                If dGradJePix <= 0 Then Continue For
                ' Kandidat ?
                Dim d As Double = Math.Abs(Math.Log(dGradJePix / dGradJeBildpunkt))
                ' The distance is the absolute log ratio, so twice as coarse and twice as fine
                ' count equally. Example: a target of 0.001°/px compared with 0.0017 gives 0.53
                ' and with 0.00085 gives 0.16, so the second level wins.
                If d < dGradJePixKandidat Then
                    dGradJePixKandidat = d
                    iStufe = iEbene
                End If
            Next iEbene

            ' der ähnlichste
            Return iStufe

        End Function

        ''' <summary>
        ''' Liefert den Kennwert Grad/Pixel auf der angegebenen Stufe
        ''' </summary>
        ''' <param name="Mitte">abzutastender Punkt</param>
        ''' <param name="Stufe">maßgebliche Stufe</param>
        ''' <returns>Grad je Bildpunkt, <c>0</c> wenn nicht bestimmbar</returns>
        ''' <remarks>
        ''' Abgetastet wird mit 64 Pixel Abstand links-rechts vom Mittelpunkt
        ''' </remarks>
        Private Function GradJeBildpunkt(Mitte As PunktLatLng, Stufe As Integer) As Double

            ' Pixelkoordinate im Mittelpunkt
            Dim gMitte As KachelPunkt = _Dienst.Projektion.NachBildpunkt(Mitte.Lat, Mitte.Lng, Stufe)
            ' A point the projection cannot place yields 0, and the caller skips that level.
            If gMitte.X = -10000 Then Return 0

            ' Je ein punkt links, rechts neben den Mittelpunkt
            Dim gMitteML As PunktLatLng = _Dienst.Projektion.NachKoordinate(gMitte.X - 32, gMitte.Y, Stufe)
            ' The points lie 32 px on either side of the middle, so the difference spans 64 px.
            Dim gMitteMR As PunktLatLng = _Dienst.Projektion.NachKoordinate(gMitte.X + 32, gMitte.Y, Stufe)

            ' Grad über 64 Pixel abstand
            Return Math.Abs(gMitteMR.Lng - gMitteML.Lng) / 64

        End Function

        ''' <summary>
        ''' Mittelpunkt in Bildschirmbereich bestimmen
        ''' </summary>
        Private Sub BestimmeMitte()

            If _Dienst Is Nothing Then Return

            ' Pixelkoordinate im Mittelpunkt
            _Mitte = _Dienst.Projektion.NachBildpunkt(_Position.Lat, _Position.Lng, _Zoom)

        End Sub

        ''' <summary>
        ''' Alles auf Anfang
        ''' </summary>
        Public Sub NeuLaden()

            ' Neu herunterladen
            _Verwalter.LeereArbeitsspeicher()
            ' The memory cache is emptied before the queue is reset, so every visible tile is
            ' requested again.
            LeereWarteschlange()
            Invalidate()

        End Sub
        ''' <summary>
        ''' Das Ergebnisbild
        ''' </summary>
        ''' <returns>Bild</returns>
        Public Function AlsBild() As Drawing.Image

            ' Bitmap von Breite * Hoehe und die Grafik bekommt das Bild
            If Width <= 0 OrElse Height <= 0 Then Return Nothing
            '
            Dim oBild As New Drawing.Bitmap(Width, Height)
            ' DrawToBitmap runs the normal paint, including Paint handlers and the bars. Tiles not
            ' yet loaded appear as substitutes or background. The caller owns the bitmap and must
            ' dispose it.
            DrawToBitmap(oBild, New Drawing.Rectangle(0, 0, Width, Height))

            ' Das Ausgabe-Ergebnis
            Return oBild

        End Function
#End Region

#Region "Karte zeichnen"
        ''' <summary>
        ''' Zeichnet die Steuerung als Kartenansicht
        ''' </summary>
        ''' <param name="e">Ereignisdaten auf Basis <see cref="WinForms.PaintEventArgs"/></param>
        Protected Overrides Sub OnPaint(e As WinForms.PaintEventArgs)

            ' Karte zeichnen
            ZeichneKarte(e)

            ' Ereignis zum Nutzer-Zeichnen
            MyBase.OnPaint(e)

            ' Und die Leisten als Letztes zeichnen
            ZeichneRandleisten(e.Graphics)

        End Sub

        ''' <summary>
        ''' Zeichnet die Karte
        ''' </summary>
        ''' <param name="e">Ereignisdaten aus <see cref="OnPaint"/></param>
        Private Sub ZeichneKarte(e As WinForms.PaintEventArgs)

            ' Ohne Dienst nichts zeichnen
            If _Dienst Is Nothing OrElse Width <= 0 OrElse Height <= 0 Then Return

            ' Vollbilder und Kacheln zeichnen
            If _Dienst.LiefertVollbild Then
                ' Während des Ziehens der zurückgelegte Weg in Pixeln
                Dim ZiehWeg As Drawing.Point = Drawing.Point.Empty
                ' In full-image mode, ZiehWeg is the start centre minus the current centre, so
                ' dragging 30 px right gives X = 30; outside a drag it is empty. GrundbildZeichnen
                ' is raised only in this mode, after the background image and before the layers.
                If _ZiehtGerade Then ZiehWeg = New Drawing.Point(CInt(_ZiehStartMitte.X - _Mitte.X),
                                                                 CInt(_ZiehStartMitte.Y - _Mitte.Y))

                ' Zuerst den Hintergrund
                ZeichneVollbild(e.Graphics, ZiehWeg)

                ' Der Externe Aufruf sollte das unmittelbar nach dem Hintergrundbild erfolgen.
                RaiseEvent GrundbildZeichnen(e.Graphics, ZiehWeg)

                ' Dazu die Ebenen
                ZeichneEbenen(e.Graphics)

            Else
                ' Breite der Kacheln für Quadrat-Webdienst-Rasterkarte (üblich)
                Dim iKachelbreite As Integer = CInt(_Dienst.Projektion.KachelGroesse.Breite)
                ' Only the width is read; tiles are treated as squares with this edge.
                If iKachelbreite <= 0 Then Return

                ' Pixelkoordinate oben links
                Dim lOLPix As Long = _Mitte.X - (Width \ 2) - _Versatz.X
                ' This is the pixel of the control's upper-left corner in the whole map at this
                ' zoom, with Versatz applied.
                Dim lOLPiy As Long = _Mitte.Y - (Height \ 2) - _Versatz.Y

                ' Kachelpunkt links oben und rechts unten
                Dim oKachelOL As KachelPunkt = New KachelPunkt(
                    CLng(Math.Floor(lOLPix / CDbl(iKachelbreite))),
                    CLng(Math.Floor(lOLPiy / CDbl(iKachelbreite))))
                ' Math.Floor on Double rounds negative values down. With 256-pixel tiles, X = -10
                ' gives column -1, where integer division would give 0.
                Dim oKachelUR As New KachelPunkt(
                    CLng(Math.Floor((lOLPix + Width) / CDbl(iKachelbreite))),
                    CLng(Math.Floor((lOLPiy + Height) / CDbl(iKachelbreite))))

                ' Wie viele Kacheln insgesamt passen da
                Dim oRaster As KachelGroesse = _Dienst.Projektion.KachelRaster(_Zoom)

                ' Kacheln, die noch geholt werden müssen
                Dim oZuEnthalten As New List(Of KachelPunkt)

                ' Sichtbare Kacheln in Kartenansicht eintragen
                _SichtbareKacheln = 0
                For iY As Long = oKachelOL.Y To oKachelUR.Y
                    For iX As Long = oKachelOL.X To oKachelUR.X

                        ' Kacheln außerhalb des Rasters überspringen
                        If iX < 0 OrElse iY < 0 Then Continue For
                        ' Columns and rows outside the raster are skipped; a raster size of 0
                        ' means no limit in that direction. _SichtbareKacheln counts only tiles
                        ' inside the raster, loaded or not.
                        If oRaster.Breite > 0 AndAlso iX >= oRaster.Breite Then Continue For
                        If oRaster.Hoehe > 0 AndAlso iY >= oRaster.Hoehe Then Continue For

                        ' Zählen und Zielfeld bestimmen
                        _SichtbareKacheln += 1
                        Dim oKachel As New KachelPunkt(iX, iY)
                        ' Each visible tile starts between one tile left of and Width right of the
                        ' corner, so CInt stays in range.
                        Dim oZiel As New Drawing.Rectangle(CInt((iX * iKachelbreite) - lOLPix),
                                                           CInt((iY * iKachelbreite) - lOLPiy),
                                                           iKachelbreite, iKachelbreite)

                        ' Holen der sofort verfügbaren ?
                        If _Verwalter.IstSofortVerfuegbar(_Dienst, oKachel, _Zoom) Then

                            ' Eintragen wenn vorhanden
                            Dim oBytes As Byte() = _Verwalter.HoleKachel(_Dienst, oKachel, _Zoom)

                            ' zeichnen
                            Using oBild As Drawing.Image = KachelAbruf.AlsBild(oBytes)
                                ' The image is decoded from the bytes on every paint and disposed
                                ' right after. Data that does not decode leaves only the
                                ' background colour.
                                If oBild IsNot Nothing Then e.Graphics.DrawImage(oBild, oZiel)
                            End Using

                        Else
                            ' Ersatz aus gröberer Stufe zeichnen, falls vorhanden
                            ZeichneErsatz(e.Graphics, oZiel, iX, iY, iKachelbreite)

                            ' Und nachholen in der Warteschlange
                            oZuEnthalten.Add(oKachel)

                        End If

                        ' Kachelgitter
                        If KachelgitterZeigen Then
                            Using oStift As New Drawing.Pen(Drawing.Color.FromArgb(80, Drawing.Color.Red))
                                e.Graphics.DrawRectangle(oStift, oZiel)
                            End Using
                        End If

                    Next iX
                Next iY

                ' Die in den Speicher aufzunehmenden
                For Each iKachel As KachelPunkt In oZuEnthalten
                    ' Tiles are queued only after the whole grid is drawn, so LadenBegonnen
                    ' handlers do not run in the middle of the pass. StelleAn ignores tiles
                    ' already pending or failed; a failed tile is not requested again until the
                    ' next queue reset.
                    StelleAn(iKachel, _Zoom)
                Next iKachel

                ' Ebenen noch
                ZeichneEbenen(e.Graphics)

            End If

        End Sub

        ''' <summary>
        ''' Zeichnet für eine fehlende Kachel den passenden Ausschnitt einer bereits vorhandenen
        ''' Kachel aus einer gröberen Stufe
        ''' </summary>
        ''' <param name="Zeichenflaeche">Zeichenfläche</param>
        ''' <param name="Ziel">Zielfeld der fehlenden Kachel</param>
        ''' <param name="Spalte">Spalte der fehlenden Kachel</param>
        ''' <param name="Zeile">Zeile der fehlenden Kachel</param>
        ''' <param name="Kante">Kantenlänge einer Kachel in Pixeln</param>
        Private Sub ZeichneErsatz(Zeichenflaeche As Drawing.Graphics, Ziel As Drawing.Rectangle,
                                  Spalte As Long, Zeile As Long, Kante As Integer)

            If _Dienst Is Nothing Then Return
            Dim oProjektion As Projektion.Projektion = _Dienst.Projektion

            ' Ecken und Mitte der fehlenden Kachel als Koordinate
            Dim oLinksOben As PunktLatLng = oProjektion.NachKoordinate(Spalte * Kante, Zeile * Kante, _Zoom)
            ' The missing tile's corners and middle are converted to map coordinates, and back
            ' into pixels at each coarser level. At most Stufenvorrat levels are searched, never
            ' below _MinZoom.
            Dim oRechtsUnten As PunktLatLng = oProjektion.NachKoordinate((Spalte + 1) * Kante, (Zeile + 1) * Kante, _Zoom)
            Dim oMittelpunkt As PunktLatLng = oProjektion.NachKoordinate((Spalte * Kante) + (Kante \ 2), (Zeile * Kante) + (Kante \ 2), _Zoom)

            ' Gröbere Stufen absteigend durchsuchen
            Dim iUntergrenze As Integer = Math.Max(_MinZoom, _Zoom - Stufenvorrat)
            ' Levels are searched finest first, and the first substitute drawn ends the search.
            For iStufe As Integer = _Zoom - 1 To iUntergrenze Step -1

                ' Pixelkoordinaten in dieser Stufe
                Dim oPxLinksOben As KachelPunkt = oProjektion.NachBildpunkt(oLinksOben.Lat, oLinksOben.Lng, iStufe)
                Dim oPxRechtsUnten As KachelPunkt = oProjektion.NachBildpunkt(oRechtsUnten.Lat, oRechtsUnten.Lng, iStufe)
                Dim oPxMitte As KachelPunkt = oProjektion.NachBildpunkt(oMittelpunkt.Lat, oMittelpunkt.Lng, iStufe)
                If oPxLinksOben.X = -10000 OrElse oPxRechtsUnten.X = -10000 OrElse oPxMitte.X = -10000 Then Continue For
                ' The middle picks the coarser tile; the corners only decide whether the missing
                ' area fits inside it.
                If oPxMitte.X < 0 OrElse oPxMitte.Y < 0 Then Continue For

                ' Kachel, in der die Mitte liegt
                Dim lSpalte As Long = oPxMitte.X \ Kante
                Dim lZeile As Long = oPxMitte.Y \ Kante
                Dim oRaster As KachelGroesse = oProjektion.KachelRaster(iStufe)
                If oRaster.Breite > 0 AndAlso lSpalte >= oRaster.Breite Then Continue For
                If oRaster.Hoehe > 0 AndAlso lZeile >= oRaster.Hoehe Then Continue For

                ' Lage des Ausschnitts innerhalb dieser Kachel
                Dim lLinks As Long = oPxLinksOben.X - (lSpalte * Kante)
                Dim lOben As Long = oPxLinksOben.Y - (lZeile * Kante)
                Dim lRechts As Long = oPxRechtsUnten.X - (lSpalte * Kante)
                Dim lUnten As Long = oPxRechtsUnten.Y - (lZeile * Kante)
                If lLinks < -Randtoleranz OrElse lOben < -Randtoleranz Then Continue For
                ' Randtoleranz absorbs rounding in the projection round trip. An area that crosses
                ' the coarser tile by more than that is skipped at this level.
                If lRechts > Kante + Randtoleranz OrElse lUnten > Kante + Randtoleranz Then Continue For

                ' Nur sofort vorhandene Kacheln
                Dim oErsatz As New KachelPunkt(lSpalte, lZeile)
                ' Only tiles already in memory are used; a substitute never starts a download.
                If Not _Verwalter.IstSofortVerfuegbar(_Dienst, oErsatz, iStufe) Then Continue For
                Dim oBytes As Byte() = _Verwalter.HoleKachel(_Dienst, oErsatz, iStufe)
                If oBytes Is Nothing Then Continue For

                ' Auf die Kachel beschränken
                lLinks = Math.Max(0L, lLinks)
                lOben = Math.Max(0L, lOben)
                lRechts = Math.Min(CLng(Kante), lRechts)
                lUnten = Math.Min(CLng(Kante), lUnten)
                ' Example with 256-pixel tiles: missing tile (5, 3) one level coarser covers
                ' pixels 640..768 and 384..512, which is 128..256, 128..256 inside tile (2, 1).
                ' That 128-pixel square is drawn enlarged to 256 pixels. Width and height are at
                ' least 1, so the source rectangle is never empty.
                Dim oQuelle As New Drawing.Rectangle(CInt(lLinks), CInt(lOben),
                                                     CInt(Math.Max(1L, lRechts - lLinks)),
                                                     CInt(Math.Max(1L, lUnten - lOben)))

                ' Ausschnitt vergrößert zeichnen
                Using oBild As Drawing.Image = KachelAbruf.AlsBild(oBytes)
                    ' Continue For inside Using still disposes the image.
                    If oBild Is Nothing Then Continue For
                    Zeichenflaeche.DrawImage(oBild, Ziel, oQuelle, Drawing.GraphicsUnit.Pixel)
                End Using

                ' Erledigt
                Exit For

            Next iStufe

        End Sub

        ''' <summary>
        ''' Daten aus den Ebenen zeichnen
        ''' </summary>
        ''' <param name="Zeichenflaeche">Arbeitsfläche</param>
        Private Sub ZeichneEbenen(Zeichenflaeche As Drawing.Graphics)

            ' With no layers, no hints are drawn either. Hints are drawn after all layers so they
            ' lie above every marker, and the caller's smoothing mode is restored at the end.
            If Ebenen.Count = 0 Then Return

            ' Funktion als Objekt-Variable
            Dim fBild As New Func(Of PunktLatLng, Drawing.Point)(AddressOf NachBildschirm)

            ' Bisherige Glättung merken
            Dim oMitglaetten As Drawing2D.SmoothingMode = Zeichenflaeche.SmoothingMode

            ' Für Linien und Flächen
            Zeichenflaeche.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            '
            For Each oEbene In Ebenen

                ' Real ?
                If oEbene Is Nothing OrElse Not oEbene.IstSichtbar Then Continue For

                ' Sichtbare Vielecke
                For Each oVieleck In oEbene.Vielecke
                    ' Within a layer the order is polygons, then polylines, then markers. A later
                    ' layer covers everything in earlier ones.
                    If Nicht_Im_Bild(oVieleck.Punkte) Then Continue For
                    oVieleck.Zeichne(Zeichenflaeche, fBild)
                Next oVieleck

                ' Sichtbare Linienzuege
                For Each oZug In oEbene.Linienzuege
                    If Nicht_Im_Bild(oZug.Punkte) Then Continue For
                    oZug.Zeichne(Zeichenflaeche, fBild)
                Next oZug

                ' Dann die Markierungen
                ' (kleinere Teile, bei denen Anti-Alias zu Verunklärungen führen kann)
                Zeichenflaeche.SmoothingMode = Drawing2D.SmoothingMode.None

                ' Sichtbare Markierungen
                For Each oMark In oEbene.Markierungen
                    ' Markers are drawn without anti-aliasing. The mode goes back to AntiAlias for
                    ' the next layer's shapes.
                    If Not oMark.IstSichtbar Then Continue For
                    Dim oPos As Drawing.Point = NachBildschirm(oMark.Position)
                    If Nicht_Im_Bild(oPos) Then Continue For
                    oMark.Zeichne(Zeichenflaeche, oPos)
                Next oMark

                ' Wieder für Linien und Flächen
                Zeichenflaeche.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            Next oEbene

            ' Hinweise zu bestimmten Markierungen
            ZeichneHinweise(Zeichenflaeche)

            ' Mitglaetten wieder in alten Zustand
            Zeichenflaeche.SmoothingMode = oMitglaetten

        End Sub

        ''' <summary>
        ''' Prüfe ob Punkt außerhalb des Bildes liegt
        ''' </summary>
        ''' <param name="Stelle">Geprüfter Punkt in Bildkoordinate</param>
        ''' <returns>Merkmal ob außerhalb</returns>
        ''' <remarks>
        ''' "Außerhalb" bezieht sich auf das Anzeigefeld mit einem Rand von 60 Pixeln.
        ''' </remarks>
        Private Function Nicht_Im_Bild(Stelle As Drawing.Point) As Boolean
            ' The 60-pixel margin keeps items whose anchor lies just outside, but whose symbol
            ' reaches into the view.
            If Stelle.X < -60 Then Return True
            If Stelle.Y < -60 Then Return True
            If Stelle.X > Width + 60 Then Return True
            If Stelle.Y > Height + 60 Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Prüfe ob ein Linienzug oder Vieleck ganz außerhalb des Bildes liegt
        ''' </summary>
        ''' <param name="Punkte">Geprüfte Punkte als Kartenkoordinate</param>
        ''' <returns>Merkmal ob außerhalb</returns>
        ''' <remarks>
        ''' "Außerhalb" bezieht sich auf das Anzeigefeld mit einem Rand von 60 Pixeln.
        ''' </remarks>
        Private Function Nicht_Im_Bild(Punkte As List(Of PunktLatLng)) As Boolean

            ' Ohne Punkte nichts zu zeichnen
            If Punkte Is Nothing OrElse Punkte.Count = 0 Then Return True

            ' Das umfassende Rechteck
            Dim dUnten As Double = Double.MaxValue
            ' This builds the bounding box in degrees; its upper-left corner is the largest
            ' latitude with the smallest longitude.
            Dim dOben As Double = Double.MinValue
            Dim dLinks As Double = Double.MaxValue
            Dim dRechts As Double = Double.MinValue

            ' Eckpunkte
            For Each oPnkt In Punkte
                If oPnkt.Lat < dUnten Then dUnten = oPnkt.Lat
                If oPnkt.Lat > dOben Then dOben = oPnkt.Lat
                If oPnkt.Lng < dLinks Then dLinks = oPnkt.Lng
                If oPnkt.Lng > dRechts Then dRechts = oPnkt.Lng
            Next oPnkt

            ' Die Eckpunkte als Pixel:
            Dim oLO As Drawing.Point = NachBildschirm(New PunktLatLng(dOben, dLinks))
            ' NachBildschirm limits values to ±(2^30 − 1), so even far-away boxes compare
            ' correctly with the margin. A shape is dropped only when its box lies wholly on one
            ' side. An empty or Nothing list counts as outside.
            Dim oRU As Drawing.Point = NachBildschirm(New PunktLatLng(dUnten, dRechts))

            ' Ganz links, oben, rechts oder unten außerhalb ?
            If oRU.X < -60 Then Return True
            If oRU.Y < -60 Then Return True
            If oLO.X > Width + 60 Then Return True
            If oLO.Y > Height + 60 Then Return True
            Return False

        End Function

        ''' <summary>
        ''' Zeichnet notwendige Hinweise
        ''' </summary>
        ''' <param name="Zeichenflaeche">Zeichenfläche</param>
        Private Sub ZeichneHinweise(Zeichenflaeche As Drawing.Graphics)

            ' Hinweise
            For Each oEbene In Ebenen

                ' Real ?
                If oEbene Is Nothing OrElse Not oEbene.IstSichtbar Then Continue For

                ' Sichtbare Markierungen
                For Each oMark In oEbene.Markierungen

                    ' Ohne Hinweis dann mal zur nächsten
                    If Not oMark.IstSichtbar OrElse oMark.Hinweis.Trim = "" Then Continue For

                    ' Unterdrückter Hinweis ?
                    Select Case oMark.HinweisZeigen
                        ' Nie never shows a hint, BeiBeruehrung shows it only for the marker under
                        ' the pointer, and every other value always shows it. Hints of only
                        ' whitespace are never shown.
                        Case HinweisArt.Nie
                            Continue For
                        Case HinweisArt.BeiBeruehrung
                            If oMark IsNot _UnterZeigerMarkierung Then Continue For
                    End Select

                    ' Jetzt kanns los gehen
                    ZeichneHinweis(Zeichenflaeche, oMark)

                Next oMark

            Next oEbene

        End Sub

        ''' <summary>
        ''' Zeichnet einen einzelnen Hinweis
        ''' </summary>
        ''' <param name="Zeichenflaeche">Zeichenfläche</param>
        ''' <param name="Zeichen">Eine Markierung mit ihrer Position, ihrem Hinweis und ihrer Größe</param>
        Private Sub ZeichneHinweis(Zeichenflaeche As Drawing.Graphics,
                                   Zeichen As Markierung)

            ' Bildschirmposition der Markierung
            Dim oLO As Drawing.Point = NachBildschirm(Zeichen.Position)

            ' Schrift der Markierung, sonst die des Steuerelements
            Dim oSchrift As Drawing.Font = If(Zeichen.HinweisSchrift, Font)

            ' Höhe und Länge des Textfeldes
            Dim gr As Drawing.SizeF = Zeichenflaeche.MeasureString(Zeichen.Hinweis, oSchrift)

            ' Das Feld, in dem alles steht
            Dim oFeld As New Drawing.Rectangle(oLO.X + 10,
                                               oLO.Y - Zeichen.Groesse.Height - CInt(gr.Height) - 4,
                                               CInt(gr.Width) + 8, CInt(gr.Height) + 4)

            ' mit weiß-transparenter Füllung
            Using oLuft As New Drawing.SolidBrush(Drawing.Color.FromArgb(230, Drawing.Color.White))
                ' The box starts 10 px right of the marker point, and its bottom edge lies the
                ' marker's height above it. Example: a marker 20 px high with text 14 px high
                ' gives a box from 38 to 20 px above the point.
                Zeichenflaeche.FillRectangle(oLuft, oFeld)
            End Using

            ' schwarz-transparenter Rand
            Using oStift As New Drawing.Pen(Drawing.Color.FromArgb(180, Drawing.Color.Black))
                Zeichenflaeche.DrawRectangle(oStift, oFeld)
            End Using

            ' Text in der Hinweisfarbe der Markierung, sonst schwarz
            Using oPinsel As New Drawing.SolidBrush(If(Zeichen.HinweisFarbe.IsEmpty, Drawing.Color.Black, Zeichen.HinweisFarbe))
                Zeichenflaeche.DrawString(Zeichen.Hinweis, oSchrift,
                                          oPinsel,
                                          oFeld.X + 4,
                                          oFeld.Y + 2)
            End Using

        End Sub

        ''' <summary>
        ''' Zeichnet die Leisten am Bildrand
        ''' </summary>
        ''' <param name="Zeichenflaeche">Zeichenfläche</param>
        Private Sub ZeichneRandleisten(Zeichenflaeche As Drawing.Graphics)

            ' Ohne Dienst nichts zeichnen
            If _Dienst Is Nothing OrElse Width <= 0 OrElse Height <= 0 Then Return

            ' Feinere Zeichnung
            Dim oGlatt As Drawing2D.SmoothingMode = Zeichenflaeche.SmoothingMode
            ' The smoothing mode is restored in Finally, even when a bar fails.
            Zeichenflaeche.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            ' Fehler beim Zeichnen der Leisten übergehen
            Try
                ' An error in one bar is swallowed so the map stays visible, but the bars after it
                ' are skipped for this paint.
                If MassstabAnzeigen Then ZeichneMassstab(Zeichenflaeche)
                If QuellenvermerkAnzeigen Then ZeichneQuellenvermerk(Zeichenflaeche)
                ZeichneAnzeigefeld(Zeichenflaeche)
            Catch
            Finally
                ' Also wiederherstellen
                Zeichenflaeche.SmoothingMode = oGlatt
            End Try

        End Sub

        ''' <summary>
        ''' Zeichnet den Leistenmaßstab
        ''' </summary>
        ''' <param name="Zeichenflaeche">Zeichenfläche</param>
        Private Sub ZeichneMassstab(Zeichenflaeche As Drawing.Graphics)

            ' Position der Leiste in der Zeichenfläche
            Dim iUnten As Integer = Height - Randabstand - Leistenhoehe
            ' und die Höhe innerhalb der Leiste
            Dim iBalken As Integer = iUnten + 9

            ' Zwei Punkte im Abstand von 100 Pixeln
            Dim oLinks As PunktLatLng = NachKoordinate(Randabstand, iBalken)
            ' This is the ground distance of 100 pixels at the height of the bar, at the left edge
            ' where the bar is drawn. An empty coordinate means there is no service, and then no
            ' bar is drawn.
            Dim oRechts As PunktLatLng = NachKoordinate(Randabstand + Balkenbreite, iBalken)
            If oLinks.IstLeer OrElse oRechts.IstLeer Then Return

            ' Entfernung in Metern
            Dim dEntfernung As Double = Entfernung(oLinks, oRechts)
            If dEntfernung <= 0 Then Return

            ' Meter je Pixel
            Dim dMeterJePix As Double = dEntfernung / Balkenbreite

            ' Runde Zahl als Maßangabe bei dem entsprechenden Zoom
            Dim dZahl As Double = RundeLaenge(dMeterJePix * Balkenbreite)
            ' Example: 100 px = 347 m gives 3.47 m per pixel, rounded down to 200 m, so the bar is
            ' 200 / 3.47 ≈ 58 px. Since values round down to 1, 2 or 5 × 10^n, the bar is always
            ' 40 to 100 px long.
            If dZahl <= 0 Then Return

            ' Anzahl der Bildpunkte, welche dieser Zahl entsprechen für die Balkenbreite
            Dim iBalkenlaenge As Integer = CInt(dZahl / dMeterJePix)
            ' The 20-pixel minimum and the control width bound the bar.
            If iBalkenlaenge < 20 OrElse iBalkenlaenge > Width Then Return

            ' Das Feld für Balken, Text und Abstände
            Dim sLaengentext As String = Laengentext(dZahl)
            Dim iBreite As Integer = CInt(Math.Ceiling(Zeichenflaeche.MeasureString(sLaengentext, Font).Width))
            ' The box holds a 6 px left margin, the bar, a 4 px gap, the text and a 6 px right
            ' margin.
            Dim oLeistenFeld As New Drawing.Rectangle(Randabstand, iUnten, iBalkenlaenge + iBreite + 16, Leistenhoehe)

            ' Feld zeichnen
            ZeichneFeld(Zeichenflaeche, oLeistenFeld)

            ' Der Maßstabsbalken.
            ' Höhe des Balkens über die Hälfte der Leiste
            Dim iMitte As Integer = oLeistenFeld.Y + (oLeistenFeld.Height \ 2)
            ' Balken-Anfang und Ende
            Dim iBalken1 As Integer = oLeistenFeld.X + 6
            Dim iBalken2 As Integer = iBalken1 + iBalkenlaenge

            ' Schwarzer Balken von links nach rechts, und vorne und hinten senkrechte Striche
            Using oStift As New Drawing.Pen(Drawing.Color.Black, 1)
                Zeichenflaeche.DrawLine(oStift, iBalken1, iMitte, iBalken2, iMitte)
                Zeichenflaeche.DrawLine(oStift, iBalken1, iMitte - 4, iBalken1, iMitte + 4)
                Zeichenflaeche.DrawLine(oStift, iBalken2, iMitte - 4, iBalken2, iMitte + 4)
            End Using

            ' Schwarzer Text
            Using oPinsel As New Drawing.SolidBrush(Drawing.Color.Black)
                Zeichenflaeche.DrawString(sLaengentext, Font,
                                          oPinsel,
                                          iBalken2 + 4,
                                          oLeistenFeld.Y + 1)
            End Using

        End Sub

        ''' <summary>
        ''' Zeichnet den Quellenvermerk
        ''' </summary>
        ''' <param name="Zeichenflaeche">Zeichenfläche</param>
        Private Sub ZeichneQuellenvermerk(Zeichenflaeche As Drawing.Graphics)

            ' Laufende Verweisliste
            _Quellenlinks.Clear()

            ' Darstellung: Verweise blau unterstrichen, sonstiger Text grau
            Dim sQuellenvermerk As String = If(_Dienst.Copyright, "").Trim
            ' The link list is rebuilt on every paint, so clicks match only links drawn last.
            ' Empty credits leave it empty.
            If sQuellenvermerk = "" Then Return

            ' Auf höchstens die halbe Breite kürzen
            Dim iMaxbreite As Integer = Width \ 2
            Dim iBreite As Integer = Breite(Zeichenflaeche, sQuellenvermerk)
            ' Each step cuts two characters and measures the rest with an ellipsis; once that
            ' fits, the ellipsis is appended and the loop ends. At four characters or fewer the
            ' loop stops even if the text is still too wide.
            Do While iBreite > iMaxbreite AndAlso sQuellenvermerk.Length > 4
                sQuellenvermerk = sQuellenvermerk.Substring(0, sQuellenvermerk.Length - 2)
                iBreite = Breite(Zeichenflaeche, sQuellenvermerk & "…")
                If iBreite <= iMaxbreite Then sQuellenvermerk &= "…"
            Loop

            ' Breite des Leistenfeldes bestimmen
            Dim iLeistenbreite12 As Integer = iBreite + 12
            Dim oLeistenFeld As New Drawing.Rectangle(Width - Randabstand - iLeistenbreite12,
                                                      Height - Randabstand - Leistenhoehe,
                                                      iLeistenbreite12,
                                                      Leistenhoehe)
            ' Without room for the 6 px margin left of the credits, nothing is drawn and no links
            ' are recorded.
            If oLeistenFeld.X < Randabstand Then Return

            ' feld
            ZeichneFeld(Zeichenflaeche, oLeistenFeld)

            ' Schreiben
            Dim xText As Integer = oLeistenFeld.X + 6
            ' Pieces are measured and drawn with GenericTypographic, the same format Breite uses.
            ' They join without gaps, and each link box matches its drawn text; link boxes span
            ' the full height of the bar.
            Dim yText As Integer = oLeistenFeld.Y + 1
            ' Den Text stückweise auftragen
            For Each oStueckchen In Zerlege(sQuellenvermerk)

                ' Größe bestimmen
                Dim iStueckbreite As Integer = Breite(Zeichenflaeche, oStueckchen.Text)

                ' Text ohne Verweis grau, Verweis blau unterstrichen
                If oStueckchen.Adresse = "" Then

                    ' Einfacher Text
                    Using oPinsel As New Drawing.SolidBrush(Drawing.Color.FromArgb(80, 80, 80))
                        Zeichenflaeche.DrawString(oStueckchen.Text, Font, oPinsel,
                                                  New Drawing.PointF(xText, yText), Drawing.StringFormat.GenericTypographic)
                    End Using

                Else

                    ' unterstrichen link
                    Using oPinsel As New Drawing.SolidBrush(Drawing.Color.FromArgb(0, 90, 180))
                        ' An underlined font is created for each link and disposed after drawing.
                        Using oHervor As New Drawing.Font(Font, Font.Style Or Drawing.FontStyle.Underline)
                            Zeichenflaeche.DrawString(oStueckchen.Text, oHervor, oPinsel,
                                                      New Drawing.PointF(xText, yText), Drawing.StringFormat.GenericTypographic)
                        End Using
                    End Using

                    ' Verweis eintragen
                    _Quellenlinks.Add(New Quellenlink With {.Feld = New Drawing.Rectangle(xText, oLeistenFeld.Y, iStueckbreite, oLeistenFeld.Height),
                                                            .Adresse = oStueckchen.Adresse})

                End If

                ' und nach rechts rüber rutschen
                xText += iStueckbreite

            Next oStueckchen

        End Sub

        ''' <summary>
        ''' Zeichnet den beliebigen Anzeigetext
        ''' </summary>
        ''' <param name="Zeichenflaeche">Zeichenfläche</param>
        Private Sub ZeichneAnzeigefeld(Zeichenflaeche As Drawing.Graphics)

            ' Darstellung
            Dim sAnzeigefeld As String = If(Anzeigefeld, "").Trim
            If sAnzeigefeld = "" Then Return

            ' Die einzelnen Zeilen
            Dim aZeilen As String() = sAnzeigefeld.Split({Environment.NewLine, vbLf},
                                                         StringSplitOptions.RemoveEmptyEntries)
            ' Lines are split at CRLF or LF, and empty lines are dropped.
            If aZeilen.Length = 0 Then Return

            ' Zeichendaten und Ausmaß
            Dim iZeilenhohe As Integer = CInt(Math.Ceiling(Font.GetHeight(Zeichenflaeche))) + 2
            Dim iBreite As Integer = 0
            ' Breite und Höhe 
            For Each sZeile In aZeilen
                iBreite = Math.Max(iBreite, Breite(Zeichenflaeche, sZeile))
            Next sZeile
            Dim iBreite12 As Integer = iBreite + 12
            Dim iGesamthoehe As Integer = (aZeilen.Length * iZeilenhohe) + 6
            If iBreite12 > Width - 12 Then iBreite12 = Width - 12
            If iBreite12 <= 0 Then Return
            ' Example: three lines with a font height of 13 give a line height of 15 and a box 3 ×
            ' 15 + 6 = 51 px high. The width is limited to the control width minus 12; the height
            ' is not limited.
            Dim oFeld As New Drawing.Rectangle(Width - Randabstand - iBreite12, Randabstand, iBreite12, iGesamthoehe)

            ' feld
            ZeichneFeld(Zeichenflaeche, oFeld)

            ' Schreiben
            Using oHervor As New Drawing.SolidBrush(Drawing.Color.FromArgb(60, 60, 60))
                For n As Integer = 0 To aZeilen.Length - 1
                    Zeichenflaeche.DrawString(aZeilen(n), Font, oHervor,
                                              New Drawing.PointF(oFeld.X + 6, oFeld.Y + 3 + (n * iZeilenhohe)), Drawing.StringFormat.GenericTypographic)
                Next n
            End Using

        End Sub

        ''' <summary>
        ''' Aufsplitten des Vermerks in Text und Verweise
        ''' </summary>
        ''' <param name="Vermerk">Darzustellender Text, ggf. mit URL</param>
        ''' <returns>Liste der Einzelteile</returns>
        Private Shared Function Zerlege(Vermerk As String) As List(Of Textstueck)

            ' Das Ergebnis
            Dim oListe As New List(Of Textstueck)

            ' Verweise erkennen
            Dim oRegex As New Regex("(https?://|www\.)[^\s,;]+", RegexOptions.IgnoreCase)

            ' Erstes Stückchen
            Dim iRest As Integer = 0

            ' Daraus das Ergebnis aufbauen
            For Each oTreffer As Match In oRegex.Matches(Vermerk)

                ' Treffer ohne abschließende Satzzeichen
                Dim sTreffer As String = oTreffer.Value.TrimEnd("."c, ")"c, "]"c, ":"c)

                ' Text vor dem Treffer
                If oTreffer.Index > iRest Then
                    oListe.Add(New Textstueck With {.Text = Vermerk.Substring(iRest, oTreffer.Index - iRest),
                                                    .Adresse = ""})
                End If

                ' Den Treffer mit Adresse hinzufügen
                oListe.Add(New Textstueck With {.Text = sTreffer,
                                                .Adresse = If(sTreffer.StartsWith("www.", StringComparison.OrdinalIgnoreCase),
                                                              "https://" & sTreffer, sTreffer)})

                ' Weiter hinter dem Treffer
                iRest = oTreffer.Index + sTreffer.Length

            Next oTreffer

            ' Rest dazufügen
            If iRest < Vermerk.Length Then
                ' The text after the last match, or the whole text when nothing matched, becomes
                ' one plain piece.
                oListe.Add(New Textstueck With {.Text = Vermerk.Substring(iRest),
                                                .Adresse = ""})
            End If

            ' Das war es
            Return oListe

        End Function

        ''' <summary>
        ''' Breite eines Textes im Standard-Zeichensatz
        ''' </summary>
        ''' <param name="Zeichenflaeche">Zeichenfläche</param>
        ''' <param name="Inhalt">Der Text</param>
        ''' <returns>Ganze Breite in Pixel</returns>
        Private Function Breite(Zeichenflaeche As Drawing.Graphics, Inhalt As String) As Integer
            If Inhalt = "" Then Return 0
            ' A layout width of Integer.MaxValue keeps the text from wrapping, and rounding up
            ' means boxes never cut off a pixel. An empty text returns 0 without measuring.
            Return CInt(Math.Ceiling(Zeichenflaeche.MeasureString(Inhalt, Font, Integer.MaxValue, Drawing.StringFormat.GenericTypographic).Width))
        End Function

        ''' <summary>
        ''' Prüfe ob ein Verweis an der Stelle hinterlegt ist
        ''' </summary>
        ''' <param name="Stelle">Pixelkoordinate</param>
        ''' <returns>Adresse des Verweises, sonst leer</returns>
        Private Function VerweisAn(Stelle As Drawing.Point) As String

            ' Ohne Quellenvermerk nichts
            If Not QuellenvermerkAnzeigen Then Return ""

            ' Wo geklickt wird
            For Each oQuelle In _Quellenlinks
                ' The check above matters because, while the credits are hidden, the list still
                ' holds the links of the last paint that drew them.
                If oQuelle.Feld.Contains(Stelle) Then Return oQuelle.Adresse
            Next oQuelle

            ' garnichts gefunden
            Return ""

        End Function

        ''' <summary>
        ''' Öffnet den angegebenen Verweis im Standardbrowser
        ''' </summary>
        ''' <param name="Adresse">Weblink</param>
        Private Shared Sub OeffneVerweis(Adresse As String)

            ' Prüfen ob das überhaupt so geht
            Dim oUri As Uri = Nothing
            ' Only absolute http and https addresses are opened; anything else is ignored.
            If Not Uri.TryCreate(Adresse, UriKind.Absolute, oUri) Then Return
            If oUri.Scheme <> Uri.UriSchemeHttp AndAlso oUri.Scheme <> Uri.UriSchemeHttps Then Return

            ' OK los geht's
            Try
                ' On .NET, UseShellExecute must be True for a URL to open in the default browser.
                ' Failures are ignored.
                Process.Start(New ProcessStartInfo(oUri.AbsoluteUri) With {.UseShellExecute = True})
            Catch
                ' Darf scheitern und einfach nicht weitermachen
            End Try

        End Sub

        ''' <summary>
        ''' Zeichnet eine abgerundete, halb transparente Fläche als Hintergrund einer Beschriftung
        ''' </summary>
        ''' <param name="Zeichenflaeche">Zeichenfläche</param>
        ''' <param name="Feld">Einzunehmendes Feld</param>
        Private Shared Sub ZeichneFeld(Zeichenflaeche As Drawing.Graphics, Feld As Drawing.Rectangle)

            ' Fülle und Rand
            Using oFuellung As Drawing2D.GraphicsPath = AbgerundetesRechteck(Feld, 4)
                Using oPinsel As New Drawing.SolidBrush(Drawing.Color.FromArgb(190, Drawing.Color.White))
                    Zeichenflaeche.FillPath(oPinsel, oFuellung)
                End Using
                Using oRandstift As New Drawing.Pen(Drawing.Color.FromArgb(120, Drawing.Color.Gray))
                    Zeichenflaeche.DrawPath(oRandstift, oFuellung)
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Pfad eines abgerundeten Rechtecks.
        ''' </summary>
        ''' <param name="Feld">Umfassendes Rechteck</param>
        ''' <param name="Radius">Radius der Rundung</param>
        ''' <returns>Pfad aus vier Bögen</returns>
        Private Shared Function AbgerundetesRechteck(Feld As Drawing.Rectangle, Radius As Integer) As Drawing2D.GraphicsPath
            ' Die Bögen brauchen den Durchmesser. Ist das Feld dafür zu klein,
            ' wird ein einfaches Rechteck geliefert.
            Dim oGrafikpfad As New Drawing2D.GraphicsPath()
            Dim iDurchmesser As Integer = Radius * 2
            ' The arcs need the diameter. A radius of 4 requires a field larger than 8 × 8,
            ' otherwise a plain rectangle is used. The caller disposes the path.
            If iDurchmesser > 0 AndAlso Feld.Width > iDurchmesser AndAlso Feld.Height > iDurchmesser Then
                ' Bogen links oben
                oGrafikpfad.AddArc(Feld.X, Feld.Y, iDurchmesser, iDurchmesser, 180, 90)
                ' Bogen rechts oben
                oGrafikpfad.AddArc(Feld.Right - iDurchmesser, Feld.Y, iDurchmesser, iDurchmesser, 270, 90)
                ' Bogen rechts unten
                oGrafikpfad.AddArc(Feld.Right - iDurchmesser, Feld.Bottom - iDurchmesser, iDurchmesser, iDurchmesser, 0, 90)
                ' Bogen links unten
                oGrafikpfad.AddArc(Feld.X, Feld.Bottom - iDurchmesser, iDurchmesser, iDurchmesser, 90, 90)
                ' Schließen, also voller Rand
                oGrafikpfad.CloseFigure()
            Else
                oGrafikpfad.AddRectangle(Feld)
            End If

            Return oGrafikpfad

        End Function

        ''' <summary>
        ''' Entfernungsmessung zweier Punkte in Metern
        ''' </summary>
        ''' <param name="Von">Startpunkt</param>
        ''' <param name="Bis">Zielpunkt</param>
        ''' <returns>Gerade Entfernung</returns>
        Private Shared Function Entfernung(Von As PunktLatLng, Bis As PunktLatLng) As Double

            ' Position von Punkt 'Von'
            Dim lonVon As Double = Von.Lng
            Dim latVon As Double = Von.Lat
            ' Position von Punkt 'Bis'
            Dim lonBis As Double = Bis.Lng
            Dim latBis As Double = Bis.Lat
            ' Differenzen
            Dim dDeltaLatitude As Double = latBis - latVon
            Dim dDeltaLongitude As Double = lonBis - lonVon
            ' Umrechnung von Winkeln in rad
            Dim dDegToRad As Double = System.Math.PI / 180
            dDeltaLatitude = dDeltaLatitude * dDegToRad
            dDeltaLongitude = dDeltaLongitude * dDegToRad

            ' Berechnung erfolgt anhand der Haversine-Formel mit einem mittleren Erdradius von 6371 km
            Dim a As Double = (Math.Sin(dDeltaLatitude / 2) * Math.Sin(dDeltaLatitude / 2)) + (Math.Cos(latVon * dDegToRad) * Math.Cos(latBis * dDegToRad) * Math.Sin(dDeltaLongitude / 2) * Math.Sin(dDeltaLongitude / 2))
            ' This is the haversine formula with a radius of 6371 km; 1° of longitude at the
            ' equator gives about 111.2 km.
            Return 2 * 6371000 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a))

        End Function

        ''' <summary>
        ''' Runden auf eine schöne ganze Zahl
        ''' </summary>
        ''' <param name="Meter">Zahl in Metern</param>
        ''' <returns>Abgerundet auf 1, 2 oder 5 mal eine Zehnerpotenz</returns>
        Private Shared Function RundeLaenge(Meter As Double) As Double

            ' Nichts da
            If Meter <= 0 Then Return 0

            ' Zehnerpotenz und Faktor
            Dim dEinz As Double = Math.Pow(10, Math.Floor(Math.Log10(Meter)))
            ' Example: 347 gives 10^2 = 100 and a factor of 3.47, which yields 200. The result is
            ' always rounded down; zero or less gives 0.
            Dim dBasis As Double = Meter / dEinz

            ' Abrunden auf 5, 2 oder 1
            If dBasis >= 5 Then Return 5 * dEinz
            If dBasis >= 2 Then Return 2 * dEinz

            ' Unteres Ende
            Return dEinz

        End Function

        ''' <summary>
        ''' Formatiert die Entfernung in Metern als Anzeigetext
        ''' </summary>
        ''' <param name="Meter">gerundete Entfernung in Metern</param>
        ''' <returns>anzeige</returns>
        Private Shared Function Laengentext(Meter As Double) As String

            ' Anzeige "m" oder "km"-Format
            If Meter < 1000 Then Return CInt(Meter).ToString(Globalization.CultureInfo.CurrentCulture) & " m"
            Dim d As Double = Meter / 1000
            ' Values below 1000 are shown as whole metres, for example "500 m". Below 10 km,
            ' values show at most one decimal in the current culture's separator, for example "2
            ' km"; from 10 km there are no decimals, for example "20 km".
            Return d.ToString(If(d < 10, "0.#", "0"), Globalization.CultureInfo.CurrentCulture) & " km"

        End Function

        ''' <summary>
        ''' Zeichnen bei Größenänderung
        ''' </summary>
        ''' <param name="e">Ereignisdaten</param>
        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            ' Ausschnitt depends on the size, so in full-image mode the next paint sees a new
            ' extent and requests a new image.
            Me.Invalidate()
        End Sub

#End Region

#Region "Netzwerkzugriff via Kachelverwalter"

        ''' <summary>
        ''' Eine Kachel in die Ladeschlange aufnehmen
        ''' </summary>
        ''' <param name="Kachel">abzuholende Kachel</param>
        ''' <param name="Zoom">Zoomstufe der Kachel</param>
        ''' <param name="FuerDienst">Wenn ein anderer Kartendienst als der angezeigte gilt</param>
        Private Sub StelleAn(Kachel As KachelPunkt, Zoom As Integer, Optional FuerDienst As WebTileProvider = Nothing)

            ' Welcher Dienst
            Dim oDienst As WebTileProvider = If(FuerDienst, _Dienst)
            ' The key is the service's tile id, zoom, X and Y joined with "|" in invariant
            ' formatting. Background tiles of another service therefore never share a key with
            ' tiles of the shown service, whatever the current culture.
            If oDienst Is Nothing Then Return

            ' Schlüssel der Kachel
            Dim sName As String = oDienst.KachelKennung.ToString &
                                  "|" & Zoom.ToString(Globalization.CultureInfo.InvariantCulture) &
                                  "|" & Kachel.X.ToString(Globalization.CultureInfo.InvariantCulture) &
                                  "|" & Kachel.Y.ToString(Globalization.CultureInfo.InvariantCulture)

            ' Ausstehende in Liste im Speicher aufnehmen
            Dim lErstmalig As Boolean = False
            ' Löschnummer
            Dim iNr As Integer
            ' The key is looked up and added under the same lock the workers use. While a tile is
            ' pending it is queued at most once. The generation read here ties this job to the
            ' current state of the queue.
            SyncLock _Sperre

                ' Lade gerade ?
                If _Ausstehend.Contains(sName) Then Return

                ' Bereits vergeblich geholt ?
                If _Vergeblich.Contains(sName) Then Return

                ' Erstmals ?
                lErstmalig = (_Ausstehend.Count = 0)

                ' Eintragen in die Liste(n)
                _Ausstehend.Add(sName)

                ' Löschnummer merken
                iNr = _Generation

            End SyncLock

            ' Eventuell Bescheid sagen
            If lErstmalig Then RaiseEvent LadenBegonnen()

            ' In Threadpool stecken
            ThreadPool.QueueUserWorkItem(Sub()

                                             ' Inzwischen gelöscht ?
                                             SyncLock _Sperre
                                                 ' If LeereWarteschlange has raised _Generation since
                                                 ' queuing, it has already cleared both sets. The
                                                 ' stale job then ends without fetching, without
                                                 ' touching the new sets and without a repaint.
                                                 If iNr <> _Generation Then Return
                                             End SyncLock

                                             ' Die Kachel holen dann ist im Speicher
                                             Dim oBytes As Byte() = Nothing
                                             Try
                                                 ' This runs on a pool thread. The manager is read
                                                 ' from the field now, not at queuing time, so a
                                                 ' Verwalter replaced in the meantime is the one
                                                 ' used. An exception counts as an empty result.
                                                 oBytes = _Verwalter.HoleKachel(oDienst, Kachel, Zoom)
                                             Catch
                                                 ' Versuchen geht ab und zu schief
                                             End Try

                                             ' Entferne aus Ausstehendenliste
                                             Dim lLeer As Boolean = False
                                             ' The generation is checked again after the possibly
                                             ' long fetch. A queue reset during the download must
                                             ' not let this job remove a new entry with the same
                                             ' name, or record a failure that belongs to the old
                                             ' state.
                                             SyncLock _Sperre

                                                 ' Auch dabei überprüfen ob nicht eine Löschung läuft
                                                 If iNr <> _Generation Then Return

                                                 ' Beendet, damit muss aus der Liste
                                                 _Ausstehend.Remove(sName)

                                                 ' Wenn vergebens dann mal auch merken
                                                 ' um nicht unnötig zu fragen
                                                 If oBytes Is Nothing OrElse oBytes.Length = 0 Then
                                                     ' The failure set never grows beyond
                                                     ' cVergeblichHoechstens entries. When that limit is
                                                     ' reached, all remembered failures are dropped at
                                                     ' once, and those tiles are requested again on the
                                                     ' next paint.
                                                     If _Vergeblich.Count >= cVergeblichHoechstens Then _Vergeblich.Clear()
                                                     _Vergeblich.Add(sName)
                                                 End If

                                                 ' Am Ende alles fertig
                                                 lLeer = (_Ausstehend.Count = 0)

                                             End SyncLock

                                             ' Neuzeichnen
                                             ZeichneNeu(lLeer)

                                         End Sub)

        End Sub

        ''' <summary>
        ''' Bildschirm neu zeichnen
        ''' </summary>
        ''' <param name="WarLetzter">Wenn <c>True</c> dann meldet das Ereignis "LadenBeendet" das auch</param>
        Private Sub ZeichneNeu(WarLetzter As Boolean)

            ' This runs on the pool thread. BeginInvoke needs a window handle, and the control can
            ' still be disposed between the check and the call; the Catch absorbs that case.
            Try

                ' Sicher ist so ?
                If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return

                ' Im UI-Thread neu zeichnen
                BeginInvoke(New Action(Sub()

                                           ' Jetzt neu malen
                                           If Me.IsDisposed Then Return
                                           ' LadenBeendet is raised on the UI thread after the
                                           ' repaint is scheduled. Only the job whose removal left
                                           ' the pending set empty passes True.
                                           Invalidate()

                                           ' Falls keine mehr lädt, Bescheid sagen
                                           If WarLetzter Then RaiseEvent LadenBeendet()

                                       End Sub))

            Catch
                ' Darf scheitern, da das Steuerelement zwischenzeitlich
                ' entsorgt worden sein kann
            End Try

        End Sub

        ''' <summary>
        ''' Warteschlange leeren, Generation erhöhen
        ''' </summary>
        Private Sub LeereWarteschlange()

            ' Dropped pending tiles end the loading that LadenBegonnen announced; the stale jobs
            ' return silently, and the new view raises LadenBegonnen again if it loads.
            Dim lLiefNoch As Boolean
            ' sperren
            SyncLock _Sperre

                ' Ausstehende streichen
                lLiefNoch = (_Ausstehend.Count > 0)
                _Ausstehend.Clear()
                ' Clearing the failures too means tiles that failed before are tried again after
                ' every zoom change, service change or NeuLaden.
                _Vergeblich.Clear()

                ' Generationengrenze
                _Generation += 1

            End SyncLock
            If lLiefNoch Then RaiseEvent LadenBeendet()

        End Sub

#End Region

#Region "Getroffene(r) Markierung, Linie, Vieleck"
        ''' <summary>
        ''' Suche danach bei einer Stelle eine Markierung getroffen wurde
        ''' </summary>
        ''' <param name="Stelle">Pixelkoordinate (Formular)</param>
        ''' <returns>Markierung, ansonsten <c>Nichts</c> wenn nichts getroffen</returns>
        ''' <remarks>
        ''' Es wird von der obersten Ebene abwärts gesucht
        ''' </remarks>
        Public Function MarkierungAn(Stelle As Drawing.Point) As Markierung

            ' Layers are searched from last to first, and markers within a layer from last to
            ' first, so the item drawn on top wins. Hidden layers and layers with NimmtTreffer off
            ' are skipped. A layer with NimmtTreffer off is still drawn.
            For n As Integer = Ebenen.Count - 1 To 0 Step -1

                ' Die Schicht
                Dim oEbene As Kartenebene = Ebenen(n)

                ' Betretbar ?
                If oEbene Is Nothing OrElse Not oEbene.IstSichtbar Then Continue For
                If Not oEbene.NimmtTreffer Then Continue For

                ' Gesuchte Markierung
                For u As Integer = oEbene.Markierungen.Count - 1 To 0 Step -1

                    ' Die Markierung
                    Dim oFestgestellte As Markierung = oEbene.Markierungen(u)
                    If Not oFestgestellte.NimmtTreffer Then Continue For

                    ' Gerade diese ?
                    If oFestgestellte.Trifft(NachBildschirm(oFestgestellte.Position), Stelle) Then Return oFestgestellte

                Next u

            Next n

            ' Nicht gefunden
            Return Nothing

        End Function

        ''' <summary>
        ''' Suche danach, bei einer Stelle ein Linienzug getroffen wurde
        ''' </summary>
        ''' <param name="Stelle">Pixelkoordinate (Formular)</param>
        ''' <returns>Linienzug, ansonsten <c>Nichts</c> wenn nichts getroffen</returns>
        ''' <remarks>
        ''' Es wird von der obersten Ebene abwärts gesucht
        ''' </remarks>
        Public Function LinienzugAn(Stelle As Drawing.Point) As Linienzug

            ' Beim Bildschirm muß man von oben nach unten umkehren, denn der
            ' unterste wird zuerst gezeichnet
            ' Funktion als Objekt-Variable
            Dim fBild As New Func(Of PunktLatLng, Drawing.Point)(AddressOf NachBildschirm)
            '
            For n As Integer = Ebenen.Count - 1 To 0 Step -1

                ' Die Schicht
                Dim oEbene As Kartenebene = Ebenen(n)

                ' Betretbar ?
                If oEbene Is Nothing OrElse Not oEbene.IstSichtbar Then Continue For
                ' The search order matches MarkierungAn. A polyline counts as hit within
                ' Treffertoleranz pixels of its screen path.
                If Not oEbene.NimmtTreffer Then Continue For

                ' Gesuchter Linienzug
                For u As Integer = oEbene.Linienzuege.Count - 1 To 0 Step -1

                    ' Der Linienzug
                    Dim oGefunden As Linienzug = oEbene.Linienzuege(u)
                    If Not oGefunden.NimmtTreffer Then Continue For

                    ' Gerade dieses ?
                    If oGefunden.Trifft(Stelle, fBild, Treffertoleranz) Then Return oGefunden

                Next u

            Next n

            ' Nicht gefunden
            Return Nothing

        End Function

        ''' <summary>
        ''' Suche danach, bei einer Stelle ein Vieleck getroffen wurde
        ''' </summary>
        ''' <param name="Stelle">Pixelkoordinate (Formular)</param>
        ''' <returns>Vieleck, ansonsten <c>Nichts</c> wenn nichts getroffen</returns>
        ''' <remarks>
        ''' Es wird von der obersten Ebene abwärts gesucht
        ''' </remarks>
        Public Function VieleckAn(Stelle As Drawing.Point) As Vieleck

            ' Beim Bildschirm muß man von oben nach unten umkehren, denn der
            ' unterste wird zuerst gezeichnet
            Dim oStelle As PunktLatLng = NachKoordinate(Stelle)
            '
            For n As Integer = Ebenen.Count - 1 To 0 Step -1

                ' Die Schicht
                Dim oEbene As Kartenebene = Ebenen(n)

                ' Betretbar ?
                If oEbene Is Nothing OrElse Not oEbene.IstSichtbar Then Continue For
                ' Polygons are tested in map coordinates. The click point is converted once,
                ' before the loop.
                If Not oEbene.NimmtTreffer Then Continue For

                ' Gesuchtes Vieleck
                For u As Integer = oEbene.Vielecke.Count - 1 To 0 Step -1

                    ' Das Vieleck
                    Dim oGefunden As Vieleck = oEbene.Vielecke(u)
                    If Not oGefunden.NimmtTreffer Then Continue For

                    ' Gerade dieses ?
                    If oGefunden.Enthaelt(oStelle) Then Return oGefunden

                Next u

            Next n

            ' Nicht gefunden
            Return Nothing

        End Function

#End Region

#Region "Unterzeiger"
        ' Überwachung, ob die Maus gerade über einer Markierung, einem Linienzug oder einem Vieleck ist
        ''' <summary>
        ''' Markierung unter dem Zeiger
        ''' </summary>
        Private _UnterZeigerMarkierung As Markierung
        ''' <summary>
        ''' Vieleck unter dem Zeiger
        ''' </summary>
        Private _UnterZeigerVieleck As Vieleck
        ''' <summary>
        ''' Linienzug unter dem Zeiger
        ''' </summary>
        Private _UnterZeigerLinienzug As Linienzug

        ''' <summary>
        ''' Prüfen ob unter der Zeigerstelle etwas liegt um ggf. daran auszulösen
        ''' </summary>
        ''' <param name="Stelle">Stelle auf dem Schirm</param>
        Private Sub PruefeUnterZeiger(Stelle As Drawing.Point)

            ' Verweis ? dann nur die Hand anzeigen
            If VerweisAn(Stelle) <> "" Then
                ' Klickbarkeit anzeigen
                If Cursor <> WinForms.Cursors.Hand Then Cursor = WinForms.Cursors.Hand
                ' Over a link only the cursor changes. Hover state is left as it was, so no enter
                ' or leave events fire while the pointer is on the credits.
                Return
            End If
            '
            If Cursor = WinForms.Cursors.Hand Then Cursor = WinForms.Cursors.Default

            ' Getroffenes prüfen
            Dim oMarkierung As Markierung = MarkierungAn(Stelle)
            ' The priority is marker, then polyline, then polygon, so at most one of the three is
            ' set. Entering a marker that lies over a polygon therefore raises VieleckVerlassen
            ' for that polygon.
            Dim oLinienzug As Linienzug = If(oMarkierung Is Nothing,
                                             LinienzugAn(Stelle), Nothing)
            Dim oVieleck As Vieleck = If(oMarkierung Is Nothing AndAlso oLinienzug Is Nothing,
                                         VieleckAn(Stelle), Nothing)

            ' Markierung gewechselt ?
            Dim lMarkierungGewechselt As Boolean = False

            ' Betreten/Verlassen Markierung
            If oMarkierung IsNot _UnterZeigerMarkierung Then
                ' For each kind, the leave event for the previous item always comes before the
                ' enter event for the new one.
                If _UnterZeigerMarkierung IsNot Nothing Then RaiseEvent MarkierungVerlassen(_UnterZeigerMarkierung)
                _UnterZeigerMarkierung = oMarkierung
                If oMarkierung IsNot Nothing Then RaiseEvent MarkierungBetreten(oMarkierung)
                ' Only a marker change triggers a repaint, because only hints with
                ' HinweisArt.BeiBeruehrung depend on the hovered item.
                lMarkierungGewechselt = True
            End If

            ' Betreten/Verlassen Linienzug
            If oLinienzug IsNot _UnterZeigerLinienzug Then
                If _UnterZeigerLinienzug IsNot Nothing Then RaiseEvent LinienzugVerlassen(_UnterZeigerLinienzug)
                _UnterZeigerLinienzug = oLinienzug
                If oLinienzug IsNot Nothing Then RaiseEvent LinienzugBetreten(oLinienzug)
            End If

            ' Betreten/Verlassen Vieleck
            If oVieleck IsNot _UnterZeigerVieleck Then
                If _UnterZeigerVieleck IsNot Nothing Then RaiseEvent VieleckVerlassen(_UnterZeigerVieleck)
                _UnterZeigerVieleck = oVieleck
                If oVieleck IsNot Nothing Then RaiseEvent VieleckBetreten(oVieleck)
            End If

            ' Neu zeichnen, falls sich die Markierung geändert hat (Hinweise)
            If lMarkierungGewechselt Then Invalidate()

        End Sub
#End Region

#Region "Eigener Auslöser für das Klicken"

        ''' <summary>
        ''' Die Daten der Kartenverweise falls an einer Stelle ein Verweis liegt
        ''' </summary>
        Private Structure Quellenlink
            ''' <summary>
            ''' Eigenschaft - belegtes Feld
            ''' </summary>
            Public Feld As Drawing.Rectangle
            ''' <summary>
            ''' Eigenschaft - Adresse
            ''' </summary>
            Public Adresse As String
        End Structure
        ''' <summary>
        ''' Die Stücke des Quellenvermerks
        ''' </summary>
        Private Structure Textstueck
            ''' <summary>
            ''' Eigenschaft - Darzustellender Text
            ''' </summary>
            Public Text As String
            ''' <summary>
            ''' Eigenschaft - Adresse bei Link
            ''' </summary>
            Public Adresse As String
        End Structure
        ''' <summary>
        ''' Felder der Verweise im zuletzt gezeichneten Quellenvermerk
        ''' </summary>
        Private ReadOnly _Quellenlinks As New List(Of Quellenlink)

        ''' <summary>
        ''' Klick auswerten, aber nicht nach dem Ziehen
        ''' </summary>
        ''' <param name="e">Ereignisdaten mit Koordinaten des Mausklicks und Taste</param>
        Protected Overrides Sub OnMouseClick(e As WinForms.MouseEventArgs)

            ' Geklickt wenn gezogen ?
            If _HatGezogen Then
                ' Zurücknehmen
                _HatGezogen = False
                ' The drag flag is consumed here. The click that ends a real drag opens no link
                ' and raises neither MouseClick nor any item click.
                Return
            End If

            ' Verweis ? 
            Dim sQuelle As String = VerweisAn(e.Location)
            ' Source links take precedence over map items, and a link click also suppresses the
            ' base MouseClick event.
            If sQuelle <> "" Then
                ' Verweis öffnen
                OeffneVerweis(sQuelle)
                '
                Return

            End If

            ' Sonst
            MyBase.OnMouseClick(e)

            ' Markierung ?
            Dim oGetroffener As Markierung = MarkierungAn(e.Location)
            ' At most one click event is raised, in the order marker, polyline, polygon. This
            ' matches the hover priority in PruefeUnterZeiger.
            If oGetroffener IsNot Nothing Then

                ' Ja Auslösung
                RaiseEvent MarkierungGeklickt(oGetroffener, e)

            Else

                ' Linienzug ?
                Dim oLinienzug As Linienzug = LinienzugAn(e.Location)
                If oLinienzug IsNot Nothing Then

                    ' Ja Auslösung
                    RaiseEvent LinienzugGeklickt(oLinienzug, e)

                Else

                    ' Vieleck ?
                    Dim oVieleck As Vieleck = VieleckAn(e.Location)
                    If oVieleck IsNot Nothing Then

                        ' Ja Auslösung
                        RaiseEvent VieleckGeklickt(oVieleck, e)

                    End If
                End If
            End If

        End Sub

#End Region

#Region "Karte mit Zeiger bewegen um neues Gebiet anzuzeigen"
        ''' <summary>
        ''' Ereignis ist das Starten einer Ziehaktion
        ''' </summary>
        ''' <param name="e">Ereignisdaten mit Koordinaten des Mausklicks und Taste</param>
        Protected Overrides Sub OnMouseDown(e As WinForms.MouseEventArgs)

            MyBase.OnMouseDown(e)

            ' Geht nur wenn die Vorarbeiten passen
            _HatGezogen = False
            ' _HatGezogen is reset on every button press, before the checks. A flag left over from
            ' a drag whose click never arrived therefore cannot swallow the next click.
            If Not ZiehenErlaubt OrElse e.Button <> ZiehTaste Then Return

            ' Okay ziehen 
            _ZiehtGerade = True
            _ZiehStart = e.Location
            ' The centre at press time is the fixed origin for every move of this drag, and for
            ' ZiehWeg in full-image mode.
            _ZiehStartMitte = _Mitte
            ' The SizeAll cursor stays for the whole drag and is set back to Default in OnMouseUp.
            Cursor = WinForms.Cursors.SizeAll

        End Sub

        ''' <summary>
        ''' Ereignis ist das Ausführen einer Ziehaktion
        ''' </summary>
        ''' <param name="e">Ereignisdaten mit Koordinaten des Mausklicks und Taste</param>
        Protected Overrides Sub OnMouseMove(e As WinForms.MouseEventArgs)

            ' Hover tracking pauses while dragging. The new centre is always the start centre
            ' minus the total mouse offset, not a sum of small steps, so rounding does not add up.
            ' _Position is set from it directly instead of through the property, which would
            ' recompute _Mitte. Movement below the system drag size keeps the gesture a click.
            MyBase.OnMouseMove(e)

            ' Ziehen oder nur Prüfung unter dem Zeiger ?
            If Not _ZiehtGerade Then

                ' Unterzeiger prüfen
                PruefeUnterZeiger(e.Location)

            Else

                ' Nichts da zum ziehen ?
                If _Dienst Is Nothing Then Return

                ' Erst ab einer Mindestbewegung gilt das als Ziehen (kein Klick mehr)
                If Math.Abs(e.X - _ZiehStart.X) >= WinForms.SystemInformation.DragSize.Width _
                    OrElse Math.Abs(e.Y - _ZiehStart.Y) >= WinForms.SystemInformation.DragSize.Height Then _HatGezogen = True

                ' Ziehen des Hintergrundes
                _Mitte = New KachelPunkt(_ZiehStartMitte.X - (e.X - _ZiehStart.X), _ZiehStartMitte.Y - (e.Y - _ZiehStart.Y))

                ' Position herumrechnen
                _Position = _Dienst.Projektion.NachKoordinate(_Mitte.X, _Mitte.Y, _Zoom)

                ' Neu Zeichnen
                Invalidate()

            End If

        End Sub

        ''' <summary>
        ''' Ereignis ist das Beenden des Karte ziehen 
        ''' </summary>
        ''' <param name="e">Ereignisdaten mit Koordinaten des Mausklicks und Taste</param>
        Protected Overrides Sub OnMouseUp(e As WinForms.MouseEventArgs)

            MyBase.OnMouseUp(e)

            ' Ziehen ?
            If Not _ZiehtGerade Then Return

            ' Ziehen beenden
            _ZiehtGerade = False
            ' Releasing any button ends the drag. KarteGezogen is raised for every drag begun in
            ' OnMouseDown, even when the mouse did not move. Windows Forms raises MouseUp before
            ' MouseClick, so _HatGezogen is still set when OnMouseClick checks it.
            Cursor = WinForms.Cursors.Default
            Invalidate()

            ' Sagen dass gezogen ist
            RaiseEvent KarteGezogen()

        End Sub

#End Region

#Region "Maßstab und Grad"

        ''' <summary>
        ''' Ereignis ist das Drehen des Mausrades
        ''' </summary>
        ''' <param name="e">Ereignisdaten mit Koordinaten des Mausklicks und Taste</param>
        Protected Overrides Sub OnMouseWheel(e As WinForms.MouseEventArgs)
            MyBase.OnMouseWheel(e)

            ' Gezoomt ?
            If Not MausradZoomt OrElse _Dienst Is Nothing Then Return

            ' Bisheriger Stelle
            Dim oBez As PunktLatLng = NachKoordinate(e.Location)

            ' Neuer Maßstab
            Dim iZoom As Integer = _Zoom + (If(e.Delta > 0, 1, -1))
            ' One zoom level per wheel event, whatever the size of Delta. At the limits of the
            ' range nothing changes and no event is raised.
            If iZoom < _MinZoom OrElse iZoom > _MaxZoom Then Return

            ' Umsetzen
            Zoom = iZoom

            ' Und Neuberechnen welche Koordinate an dieser stelle ist
            Dim oBez1 As Drawing.Point = NachBildschirm(oBez)

            ' Versetzen, damit der Punkt unter dem Zeiger bleibt
            _Mitte = New KachelPunkt(_Mitte.X + (oBez1.X - e.X),
                                     _Mitte.Y + (oBez1.Y - e.Y))
            ' The Zoom property has just recentred on _Position, which moves the point that was
            ' under the cursor to oBez1. The centre is shifted by oBez1 minus the cursor to bring
            ' that point back. Example: if it lands 40 px right of and 10 px below the cursor, the
            ' centre moves 40 px right and 10 px down. _Position is set directly so that
            ' BestimmeMitte does not round _Mitte again.
            _Position = _Dienst.Projektion.NachKoordinate(_Mitte.X, _Mitte.Y, _Zoom)

            ' Neu Zeichnen
            Invalidate()

        End Sub

#End Region

#Region "Vollbild"

        ''' <summary>
        ''' Bildschirminhalt zeichnen
        ''' </summary>
        ''' <param name="oGraphic">Malfläche (Bildschirm)</param>
        ''' <param name="Ziehweg">Ziehweg des Mauszeigers, leer wenn nicht gezogen wird</param>
        ''' <remarks>
        ''' Vollbilder werden aus <see cref="OnPaint"/> heraus im UI-Thread angefordert.
        ''' </remarks>
        Private Sub ZeichneVollbild(oGraphic As Drawing.Graphics, Ziehweg As Drawing.Point)

            ' Bei Fehler raus
            If _Dienst Is Nothing OrElse Width <= 0 OrElse Height <= 0 Then Return

            ' 1) Untergrund
            ZeichneUntergrund(oGraphic)

            ' 2) Vorhandenes Vollbild zeichnen
            ZeichneVorhandenesVollbild(oGraphic)

            ' 3) Wenn noch nichts da ist und geladen wird, Hinweis zeigen
            If _Vollbild Is Nothing AndAlso _VollbildHolenLaeuft Then ZeichneWartehinweis(oGraphic)

            ' 4) Wenn ziehen läuft nix weiter machen
            '    Sonst Anforderung neuer Daten, wenn nötig
            If Not Ziehweg.IsEmpty Then Return
            ' No request while dragging; the existing image moves with the map instead. The
            ' Invalidate in OnMouseUp then paints with an empty ZiehWeg and starts the request.
            If _VollbildHolenLaeuft Then Return
            If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
            ' A new image is requested only when extent, size or service differ from the last
            ' request.
            If Not VollbildIstVeraltet() Then Return

            ' Holen auslösen
            _VollbildHolenLaeuft = True
            ' The busy flag is set before queuing, so later paints do not queue a second request.
            ' FordereVollbildAn is posted rather than called, so it runs after this paint has
            ' returned.
            Me.BeginInvoke(New Action(AddressOf FordereVollbildAn))

        End Sub

        ''' <summary>
        ''' Prüft ob eine Neuanforderung des Vollbildes erfolgen soll
        ''' </summary>
        ''' <returns><c>True</c> wenn neu holen, ansonsten <c>False</c></returns>
        Private Function VollbildIstVeraltet() As Boolean

            ' Erste
            If Not _VollbildAnforderung_Ausschnitt.HasValue Then Return True

            ' Prüfen
            Dim oBisher As RechteckLatLng = Ausschnitt
            ' The Double values are compared exactly. Any pan, zoom or resize that moves the
            ' extent at all counts as a change. With identical extent and size, only a different
            ' service id asks for a new image.
            If _VollbildAnforderung_Ausschnitt.Value.Lat = oBisher.Lat _
                AndAlso _VollbildAnforderung_Ausschnitt.Value.Lng = oBisher.Lng _
                AndAlso _VollbildAnforderung_Ausschnitt.Value.Breite = oBisher.Breite _
                AndAlso _VollbildAnforderung_Ausschnitt.Value.Hoehe = oBisher.Hoehe _
                AndAlso _VollbildAnforderung_Breite = Width _
                AndAlso _VollbildAnforderung_Hoehe = Height Then

                ' Gleicher Ausschnitt, aber anderer Dienst ?
                Return (_VollbildAnforderung_Kennung <> _Dienst.KachelKennung)

            Else
                ' Bildschirm hat einen anderen Ausschnitt, daher Neuanforderung
                Return True

            End If

        End Function

        ''' <summary>
        ''' Zeichnet das Untergrundbild aus dem Untergrund-Kartendienst
        ''' </summary>
        ''' <param name="oGraphic">Bildschirmfläche</param>
        Private Sub ZeichneUntergrund(oGraphic As Drawing.Graphics)

            ' Kartendienst für Untergrundbild
            Dim oUntergrund As WebTileProvider = _Dienst.Untergrund
            ' Tiles of the background service are drawn beneath the full image. A service without
            ' Untergrund draws nothing here.
            If oUntergrund Is Nothing Then Return

            ' Sichtbarer Ausschnitt
            Dim oAusschnitt As RechteckLatLng = Ausschnitt
            If Not AusschnittIstBrauchbar(oAusschnitt) Then Return

            ' An exception ends the whole background pass; tiles already drawn stay on screen.
            Try
                ' Zoom wählen, der dem aktuellen Maßstab am nächsten kommt
                Dim iZoom As Integer = StufeFuer(oUntergrund, oAusschnitt)

                ' Kachelbreite für das Raster 
                Dim iKachelbreite As Integer = CInt(oUntergrund.Projektion.KachelGroesse.Breite)
                If iKachelbreite <= 0 Then Return

                ' Die Ecken (oben-links und unten-rechts) in Pixelkoordinaten
                Dim oOben As KachelPunkt = oUntergrund.Projektion.NachBildpunkt(oAusschnitt.Oben, oAusschnitt.Links, iZoom)
                Dim oUnten As KachelPunkt = oUntergrund.Projektion.NachBildpunkt(oAusschnitt.Unten, oAusschnitt.Rechts, iZoom)
                ' A projected X of -10000 marks a point the projection cannot place, and then no
                ' background is drawn.
                If oOben.X = -10000D OrElse oUnten.X = -10000D Then Return

                ' die Kacheln ermitteln, die gebraucht werden
                Dim lXVon As Long = CLng(Math.Floor(Math.Min(oOben.X, oUnten.X) / CDbl(iKachelbreite)))
                ' Min and Max make the tile range independent of the direction of the projection's
                ' axes. More than 64 tiles, for example 9 × 8, draws no background at all.
                Dim lXBis As Long = CLng(Math.Floor(Math.Max(oOben.X, oUnten.X) / CDbl(iKachelbreite)))
                Dim lYVon As Long = CLng(Math.Floor(Math.Min(oOben.Y, oUnten.Y) / CDbl(iKachelbreite)))
                Dim lYBis As Long = CLng(Math.Floor(Math.Max(oOben.Y, oUnten.Y) / CDbl(iKachelbreite)))

                ' Bei mehr als 64 Kacheln nichts zeichnen
                If (lXBis - lXVon + 1) * (lYBis - lYVon + 1) > 64 Then Return
                Dim oRaster As KachelGroesse = oUntergrund.Projektion.KachelRaster(iZoom)

                ' Die Untergrund-Karte zeilenweise zeichnen
                For iY As Long = lYVon To lYBis
                    For iX As Long = lXVon To lXBis

                        ' Kacheln außerhalb des Rasters überspringen
                        If iX < 0 OrElse iY < 0 Then Continue For
                        If oRaster.Breite > 0 AndAlso iX >= oRaster.Breite Then Continue For
                        If oRaster.Hoehe > 0 AndAlso iY >= oRaster.Hoehe Then Continue For

                        ' Ecken der Kachel als Koordinate
                        Dim oKachel As New KachelPunkt(iX, iY)
                        ' Three corners are enough. DrawImage with three points maps the tile onto
                        ' the parallelogram upper-left, upper-right, lower-left, so a tile from
                        ' another zoom or grid is scaled onto the screen.
                        Dim oKachelLO As PunktLatLng = oUntergrund.Projektion.NachKoordinate(iX * iKachelbreite, iY * iKachelbreite, iZoom)
                        Dim oKachelRO As PunktLatLng = oUntergrund.Projektion.NachKoordinate((iX + 1) * iKachelbreite, iY * iKachelbreite, iZoom)
                        Dim oKachelLU As PunktLatLng = oUntergrund.Projektion.NachKoordinate(iX * iKachelbreite, (iY + 1) * iKachelbreite, iZoom)

                        ' Umrechnen ins Bild
                        Dim oPktLO As Drawing.Point = NachBildschirm(oKachelLO)
                        Dim oPktRO As Drawing.Point = NachBildschirm(oKachelRO)
                        Dim oPktLU As Drawing.Point = NachBildschirm(oKachelLU)

                        ' Leer oder ganz deckungsgleich
                        If oPktRO.X = oPktLO.X AndAlso oPktLU.Y = oPktLO.Y Then Continue For

                        Dim oZiel As Drawing.Point() = {oPktLO, oPktRO, oPktLU}

                        ' Holen der sofort verfügbaren ?
                        If _Verwalter.IstSofortVerfuegbar(oUntergrund, oKachel, iZoom) Then

                            ' Eintragen wenn vorhanden
                            Dim oBytes As Byte() = _Verwalter.HoleKachel(oUntergrund, oKachel, iZoom)

                            ' zeichnen
                            Using oBild As Drawing.Image = KachelAbruf.AlsBild(oBytes)
                                ' A missing background tile gets no coarser substitute. It is
                                ' queued under the background service's key and appears on a later
                                ' paint.
                                If oBild IsNot Nothing Then oGraphic.DrawImage(oBild, oZiel)
                            End Using

                        Else

                            ' im Speicher aufnehmen
                            StelleAn(oKachel, iZoom, oUntergrund)

                        End If

                    Next iX
                Next iY

            Catch ex As Exception
                ' (zeichnen scheitert dann bei irgendeiner Kachel)
            End Try

        End Sub

        ''' <summary>
        ''' Bestimmt die Stufe des Kartendienstes, deren Maßstab dem Ausschnitt am nächsten kommt
        ''' </summary>
        ''' <param name="Dienst">Kartendienst</param>
        ''' <param name="Ausschnitt">Bestimmender Ausschnitt</param>
        ''' <returns>Ähnlichste Zoomstufe</returns>
        Private Function StufeFuer(Dienst As WebTileProvider, Ausschnitt As RechteckLatLng) As Integer

            ' Grad/Pixel
            Dim dGradJeBildpunkt As Double = Ausschnitt.Breite / Math.Max(1, Width)
            ' This uses the same log-ratio rule as AehnlichsteStufe, but over the background
            ' service's zoom range and sampled at the middle of the extent. Without a usable
            ' width, the coarsest level is used.
            If dGradJeBildpunkt <= 0 Then Return Dienst.MinZoom

            ' Kandidat und sein Grad/Pixel an der Kartenmitte
            Dim oMitte As PunktLatLng = New PunktLatLng(Ausschnitt.Oben - (Ausschnitt.Hoehe / 2), Ausschnitt.Links + (Ausschnitt.Breite / 2))
            Dim iStufe As Integer = Dienst.MinZoom
            Dim dGradJePixKandidat As Double = Double.MaxValue

            ' Finden
            For iEbene As Integer = Dienst.MinZoom To Dienst.MaxZoom

                ' Weg zwischen Punkt links-rechts von der Mitte
                Dim oPxMitte As KachelPunkt = Dienst.Projektion.NachBildpunkt(oMitte.Lat, oMitte.Lng, iEbene)
                If oPxMitte.X = -10000D Then Continue For
                Dim oLinks As PunktLatLng = Dienst.Projektion.NachKoordinate(oPxMitte.X - 32, oPxMitte.Y, iEbene)
                Dim oRechts As PunktLatLng = Dienst.Projektion.NachKoordinate(oPxMitte.X + 32, oPxMitte.Y, iEbene)

                ' Wie grob ist das da
                Dim dGradJePix As Double = Math.Abs(oRechts.Lng - oLinks.Lng) / 64
                If dGradJePix <= 0 Then Continue For

                ' Kandidat?
                Dim d As Double = Math.Abs(Math.Log(dGradJePix / dGradJeBildpunkt))
                ' The comparison is strict, so of two equally close levels the lower one is kept.
                If d < dGradJePixKandidat Then
                    dGradJePixKandidat = d
                    iStufe = iEbene
                End If
            Next iEbene

            ' der ähnlichste
            Return iStufe

        End Function

        ''' <summary>
        ''' Zeichnet das Vollbild in die grafische Ausgabe
        ''' </summary>
        ''' <param name="oGraphic">Bildschirmfläche</param>
        Private Sub ZeichneVorhandenesVollbild(oGraphic As Drawing.Graphics)

            ' Ohne Ausschnitt nichts anzeigen
            If Not _Vollbild_Ausschnitt.HasValue Then Return

            ' Fehler beim Zeichnen übergehen
            Try

                ' Bild vorhanden ?
                Dim oBild As Drawing.Image = _Vollbild
                ' The field is read once into a local because VerwirfVollbild may set it to
                ' Nothing. An image disposed in the meantime makes DrawImage throw, and that is
                ' absorbed below.
                If oBild Is Nothing Then Return

                ' Ecken des Bildes auf dem Bildschirm
                Dim oAusschnitt As RechteckLatLng = _Vollbild_Ausschnitt.Value
                ' The image is placed by its own geographic extent, so it follows panning and
                ' zooming until a new one arrives.
                Dim oLO As Drawing.Point = NachBildschirm(New PunktLatLng(oAusschnitt.Oben, oAusschnitt.Links))
                Dim oUR As Drawing.Point = NachBildschirm(New PunktLatLng(oAusschnitt.Unten, oAusschnitt.Rechts))

                ' Breite und Höhe
                Dim iBreite As Integer = oUR.X - oLO.X
                Dim iHoehe As Integer = oUR.Y - oLO.Y
                If iBreite <= 0 OrElse iHoehe <= 0 Then Return
                ' Nothing is drawn when the image would be more than 12 times the control size,
                ' for example after zooming in far before the new image has arrived.
                If iBreite > Width * 12 OrElse iHoehe > Height * 12 Then Return

                ' Zeichnen
                oGraphic.DrawImage(oBild, New Drawing.Rectangle(oLO.X, oLO.Y, iBreite, iHoehe))

            Catch ex As Exception
                ' Darf scheitern, z.B. wenn das Vollbild inzwischen entsorgt wurde
            End Try

        End Sub

        ''' <summary>
        ''' Zeichnet den Ladehinweis
        ''' </summary>
        ''' <param name="oGraphic">Bildschirmfläche</param>
        Private Sub ZeichneWartehinweis(oGraphic As Drawing.Graphics)

            Try

                ' Eigene Schrift
                Using oSchrift As New Drawing.Font(Font.FontFamily, 10, Drawing.FontStyle.Regular)
                    ' Textmaß und Ursprungsstelle
                    Dim oMass As Drawing.SizeF = oGraphic.MeasureString("Kartenbild wird geladen …", oSchrift)
                    ' The text is centred, and the box adds 12 px on each side and 8 px above and
                    ' below.
                    Dim xBild As Single = (Width - oMass.Width) / 2
                    Dim yBild As Single = (Height - oMass.Height) / 2

                    ' Feld das Bedeckt wird
                    Dim oBedeckt As New Drawing.RectangleF(xBild - 12, yBild - 8, oMass.Width + 24, oMass.Height + 16)

                    ' Fläche vorne in halb deckendem Weiß
                    Using oFuellung As New Drawing.SolidBrush(Drawing.Color.FromArgb(210, Drawing.Color.White))
                        oGraphic.FillRectangle(oFuellung, oBedeckt)
                    End Using

                    ' Fläche Rand in halb deckendem Grau
                    Using oRand As New Drawing.Pen(Drawing.Color.FromArgb(120, Drawing.Color.Gray))
                        oGraphic.DrawRectangle(oRand, oBedeckt.X, oBedeckt.Y, oBedeckt.Width, oBedeckt.Height)
                    End Using

                    ' Text in dunklem Schwarz
                    Using oPinsel As New Drawing.SolidBrush(Drawing.Color.FromArgb(220, Drawing.Color.Black))
                        oGraphic.DrawString("Kartenbild wird geladen …", oSchrift, oPinsel, xBild, yBild)
                    End Using
                End Using

            Catch ex As Exception
                ' Darf möglicherweise fehlschlagen
            End Try

        End Sub

#End Region

#Region "Holen des Bildschirmes"

        ''' <summary>
        ''' Prüft ob ein Kartenausschnitt brauchbar ist
        ''' </summary>
        ''' <param name="Ausschnitt">zu prüfender Ausschnitt</param>
        ''' <returns><c>True</c> wenn brauchbar, ansonsten <c>False</c></returns>
        Private Shared Function AusschnittIstBrauchbar(Ausschnitt As RechteckLatLng) As Boolean

            ' A view is unusable if it is empty, has no size or contains NaN. It is also unusable
            ' if it reaches beyond ±90° latitude or ±180° longitude. A view showing more than one
            ' world width therefore gets neither a full image nor a background.
            If Ausschnitt = RechteckLatLng.Leer Then Return False
            If Ausschnitt.Breite <= 0D OrElse Ausschnitt.Hoehe <= 0D Then Return False
            If Double.IsNaN(Ausschnitt.Lat) OrElse Double.IsNaN(Ausschnitt.Lng) Then Return False
            If Ausschnitt.Oben > 90D OrElse Ausschnitt.Unten < -90D Then Return False
            If Ausschnitt.Links < -180D OrElse Ausschnitt.Rechts > 180D Then Return False
            ' Okay ?
            Return True

        End Function

        ''' <summary>
        ''' Anforderung des Vollbildes abgeben und laufen lassen
        ''' </summary>
        Private Sub FordereVollbildAn()

            ' Kennung 
            Dim bErledigt As Boolean = False
            ' This runs on the UI thread from the posted call. Every value the background task
            ' needs is copied into locals first, so later changes to the control do not affect the
            ' running request.
            Try

                ' Am Anfang die Werte sichern, mit denen geholt werden soll
                If _Dienst Is Nothing OrElse Not _Dienst.LiefertVollbild Then Return
                If Me.IsDisposed OrElse Width <= 0 OrElse Height <= 0 Then Return
                ' The extent is checked before anything is recorded. The corners below come from
                ' the same NachKoordinate calls as Ausschnitt, so they match it.
                Dim bzw_Ausschnitt As RechteckLatLng = Ausschnitt
                If Not AusschnittIstBrauchbar(bzw_Ausschnitt) Then Return
                Dim bzw_Oben_Links As PunktLatLng = NachKoordinate(0, 0)
                Dim bzw_Unten_Rechts As PunktLatLng = NachKoordinate(Width, Height)
                If bzw_Oben_Links = PunktLatLng.Leer OrElse bzw_Unten_Rechts = PunktLatLng.Leer Then Return
                ' The service and its id are kept, and VollbildIstVeraltet compares the stored id
                ' against the current service.
                Dim bzw_Dienst As WebTileProvider = _Dienst
                Dim bzw_Kennung As Guid = bzw_Dienst.KachelKennung
                Dim bzw_BildBreite As Integer = Width
                Dim bzw_BildHoehe As Integer = Height
                Dim bzw_Zoom As Integer = _Zoom
                ' Die Merkdaten
                _VollbildAnforderung_Ausschnitt = bzw_Ausschnitt
                _VollbildAnforderung_Breite = bzw_BildBreite
                _VollbildAnforderung_Hoehe = bzw_BildHoehe
                _VollbildAnforderung_Kennung = bzw_Kennung

                ' Starten dann
                Task.Run(Sub()

                             ' Aufruf
                             Dim oVollbild As Drawing.Image = Nothing
                             Dim lSpeichern As Boolean = False
                             Try
                                 ' Holen
                                 oVollbild = bzw_Dienst.HoleVollbild(bzw_Oben_Links, bzw_Unten_Rechts,
                                                                     bzw_BildBreite, bzw_BildHoehe,
                                                                     bzw_Zoom, lSpeichern)
                             Catch ex As Exception
                                 ' A failed fetch is handed over as Nothing instead of being
                                 ' dropped.
                                 oVollbild = Nothing
                             End Try

                             ' Übergabe
                             UebernimmVollbild(oVollbild, lSpeichern,
                                               bzw_Ausschnitt, bzw_Ausschnitt, bzw_BildBreite, bzw_BildHoehe,
                                               bzw_Kennung)

                         End Sub)

                ' Ok
                bErledigt = True

            Catch ex As Exception
                ' Nur Anlaufschwierigkeiten
            Finally
                ' This method clears the busy flag only when no task was started: no service, zero
                ' size, an unusable extent or an exception. Once a task runs, the flag stays set
                ' here.
                If Not bErledigt Then _VollbildHolenLaeuft = False
            End Try

        End Sub

        ''' <summary>
        ''' Übernimmt das geholte Vollbild im UI-Thread
        ''' </summary>
        ''' <param name="Bild">geholtes Bild, <c>Nothing</c> wenn nichts geholt wurde</param>
        ''' <param name="Unbrauchbar">Wenn <c>True</c> ist das bisherige Vollbild zu verwerfen</param>
        ''' <param name="Ausschnitt">Ausschnitt des Bildes</param>
        ''' <param name="Anforderung">Ausschnitt der Anforderung</param>
        ''' <param name="Breite">Breite der Anforderung</param>
        ''' <param name="Hoehe">Höhe der Anforderung</param>
        ''' <param name="Kennung">Kennung des Kartendienstes der Anforderung</param>
        Private Sub UebernimmVollbild(Bild As Drawing.Image, Unbrauchbar As Boolean,
                                      Ausschnitt As RechteckLatLng, Anforderung As RechteckLatLng,
                                      Breite As Integer, Hoehe As Integer, Kennung As Guid)

            ' Läuft im Threadpool, daher wie bei ZeichneNeu in den UI-Thread wechseln
            Try
                If Me.IsDisposed OrElse Not Me.IsHandleCreated Then
                    Bild?.Dispose()
                    Return
                End If
                BeginInvoke(New Action(Sub()

                                           ' Das Holen ist beendet
                                           _VollbildHolenLaeuft = False

                                           ' Entsorgt oder inzwischen ein anderer Dienst: Bild nicht mehr gebraucht
                                           If Me.IsDisposed OrElse _Dienst Is Nothing OrElse _Dienst.KachelKennung <> Kennung Then
                                               Bild?.Dispose()
                                               Return
                                           End If

                                           If Unbrauchbar Then
                                               ' Das bisherige Vollbild verwerfen, aber für dieselbe
                                               ' Anforderung nicht erneut holen
                                               Bild?.Dispose()
                                               VerwirfVollbild()
                                               _VollbildAnforderung_Ausschnitt = Anforderung
                                               _VollbildAnforderung_Breite = Breite
                                               _VollbildAnforderung_Hoehe = Hoehe
                                               _VollbildAnforderung_Kennung = Kennung
                                           ElseIf Bild IsNot Nothing Then
                                               ' Neues Bild merken, das alte entsorgen
                                               Dim oAlt As Drawing.Image = _Vollbild
                                               _Vollbild = Bild
                                               _Vollbild_Ausschnitt = Ausschnitt
                                               _Vollbild_Kennung = Kennung
                                               oAlt?.Dispose()
                                           End If

                                           ' Neu malen
                                           Invalidate()

                                       End Sub))
            Catch
                ' Das Steuerelement kann zwischenzeitlich entsorgt worden sein
                Bild?.Dispose()
            End Try

        End Sub

        ''' <summary>
        ''' Veraltetes Vollbild löschen. 
        ''' </summary>
        ''' <remarks>
        ''' Wird z.B. beim Wechsel des Kartendienstes aufgerufen.
        ''' </remarks>
        Public Sub VerwirfVollbild()

            ' Nicht mehr sperren, sonst verhaken sich zwei Threads
            Dim oAlt As Drawing.Image = _Vollbild
            ' The fields are reset before anything else, so a paint never finds them pointing to
            ' the image that is about to be disposed. Clearing the request data as well makes the
            ' next paint ask for a new image.
            _Vollbild = Nothing
            _Vollbild_Ausschnitt = Nothing
            _Vollbild_Kennung = Guid.Empty

            ' Eigene Anforderung mitentsorgen
            _VollbildAnforderung_Ausschnitt = Nothing
            _VollbildAnforderung_Breite = 0
            _VollbildAnforderung_Hoehe = 0
            _VollbildAnforderung_Kennung = Guid.Empty

            ' Entsorgen
            RaiseEvent VollbildUnbrauchbar()
            ' Listeners are told before the old image is disposed.
            oAlt?.Dispose()

        End Sub
#End Region

#Region "Ressourcenverwalter"

        ''' <summary>
        ''' Alle Ressourcen entsorgen
        ''' </summary>
        ''' <param name="disposing">ob bereinigt werden soll</param>
        Protected Overrides Sub Dispose(disposing As Boolean)

            ' Aufruf
            If disposing Then

                ' Laufendes Vollbild entsorgen
                Dim oAltesVollbild As Drawing.Image = _Vollbild
                _Vollbild = Nothing
                ' Only the full image is released here. Tile jobs still queued may finish later;
                ' ZeichneNeu then finds the control disposed and does nothing.
                oAltesVollbild?.Dispose()

            End If

            ' Das Übliche
            MyBase.Dispose(disposing)

        End Sub

#End Region

#Region "Ereignisentwürfe"

        ''' <summary>
        ''' Entwurf - Die Karte wurde gezogen
        ''' </summary>
        Public Delegate Sub KarteGezogenEventHandler()

        ''' <summary>
        ''' Entwurf - Der Kartenzoom ist verändert worden
        ''' </summary>
        Public Delegate Sub ZoomGeaendertEventHandler()

        ''' <summary>
        ''' Entwurf - Grundbild zeichnen (nach dem Hintergrund)
        ''' </summary>
        Public Delegate Sub GrundbildZeichnenEventHandler(Zeichenflaeche As Drawing.Graphics, Ziehweg As Drawing.Point)

        ''' <summary>
        ''' Entwurf - Der Kartendienst wurde geändert
        ''' </summary>
        Public Delegate Sub KartenartGeaendertEventHandler()

        ''' <summary>
        ''' Entwurf - Das Laden von Kacheln hat begonnen
        ''' </summary>
        Public Delegate Sub LadenBegonnenEventHandler()

        ''' <summary>
        ''' Entwurf - Alle ausstehenden Kacheln sind geladen
        ''' </summary>
        Public Delegate Sub LadenBeendetEventHandler()

        ''' <summary>
        ''' Entwurf - Eine Markierung wurde angeklickt
        ''' </summary>
        Public Delegate Sub MarkierungGeklicktEventHandler(Getroffene As Markierung, e As WinForms.MouseEventArgs)

        ''' <summary>
        ''' Entwurf - Die Maus ist in den Bereich einer Markierung eingetreten
        ''' </summary>
        Public Delegate Sub MarkierungBetretenEventHandler(Getroffene As Markierung)

        ''' <summary>
        ''' Entwurf - Die Maus hat den Bereich einer Markierung verlassen
        ''' </summary>
        Public Delegate Sub MarkierungVerlassenEventHandler(Verlassene As Markierung)

        ''' <summary>
        ''' Entwurf - ein Vieleck wurde angeklickt
        ''' </summary>
        Public Delegate Sub VieleckGeklicktEventHandler(Getroffenes As Vieleck, e As WinForms.MouseEventArgs)

        ''' <summary>
        ''' Entwurf - die Maus ist in den Bereich eines Vielecks gekommen
        ''' </summary>
        Public Delegate Sub VieleckBetretenEventHandler(Getroffenes As Vieleck)

        ''' <summary>
        ''' Entwurf - Die Maus hat den Bereich eines Vielecks verlassen
        ''' </summary>
        Public Delegate Sub VieleckVerlassenEventHandler(Verlassenes As Vieleck)

        ''' <summary>
        ''' Entwurf - Ein Linienzug wurde angeklickt
        ''' </summary>
        Public Delegate Sub LinienzugGeklicktEventHandler(Getroffener As Linienzug, e As WinForms.MouseEventArgs)

        ''' <summary>
        ''' Entwurf - Die Maus ist in den Bereich eines Linienzuges gekommen
        ''' </summary>
        Public Delegate Sub LinienzugBetretenEventHandler(Getroffener As Linienzug)

        ''' <summary>
        ''' Entwurf - Die Maus hat den Bereich eines Linienzuges verlassen
        ''' </summary>
        Public Delegate Sub LinienzugVerlassenEventHandler(Verlassener As Linienzug)

        ''' <summary>
        ''' Entwurf - Das Vollbild wurde entsorgt
        ''' </summary>
        Public Delegate Sub VollbildUnbrauchbarEventHandler()

#End Region

#Region "Kartenvorrat wechseln oder überprüfen"
        ''' <summary>
        ''' Die Eigenschaft <see cref="Dienst"/> wurde verändert
        ''' </summary>
        Public Event KartenartGeaendert As KartenartGeaendertEventHandler
#End Region

    End Class

End Namespace
