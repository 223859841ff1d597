Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports NORNERIO.Standard.WebTile.Kacheln
Imports NORNERIO.Standard.WebTile.Kacheln.KachelAbruf

Namespace Wms

    ''' <summary>
    ''' Die Eigenschaften eines WMS-Dienstes.
    ''' </summary>
    Public NotInheritable Class WmsFaehigkeiten

#Region "Eigenschaften"

        ''' <summary>
        ''' Stays Unbekannt when the root element carries no version attribute.
        ''' </summary>
        Public Property Fassung As WmsFassung = WmsFassung.Unbekannt

        Public Property Dienst As WmsDienst

        Public Property Wurzelebene As WmsEbene

        ''' <summary>
        ''' Builds a new list on each access, holding only requestable layers in AlleEbenen order;
        ''' changing it leaves the hierarchy untouched. Empty when no root layer exists.
        ''' </summary>
        Public ReadOnly Property Ebenen As List(Of WmsEbene)
            Get
                Dim Ergebnis As New List(Of WmsEbene)

                If Wurzelebene Is Nothing Then Return Ergebnis

                For Each Ebene In Wurzelebene.AlleEbenen
                    If Ebene.IstAbrufbar Then Ergebnis.Add(Ebene)
                Next

                Return Ergebnis
            End Get
        End Property

        Public Property KartenAnschrift As String = ""

        ''' <summary>
        ''' Filled in document order, without blank entries or exact duplicates; only the reference
        ''' is read-only, the list itself can be changed.
        ''' </summary>
        Public ReadOnly Property KartenFormate As List(Of String) = New List(Of String)

        Public Property AuskunftAnschrift As String = ""

        Public ReadOnly Property AuskunftFormate As List(Of String) = New List(Of String)

        ''' <summary>
        ''' CancellationTokenSource counts this in milliseconds, so 30 seconds.
        ''' </summary>
        Private Const Frist As Integer = 30000

#End Region

        Private Sub New()
        End Sub

#Region "Suche"

        ''' <summary>
        ''' Sucht in der Ebenenstruktur nach einer Ebene mit
        ''' einem bestimmten Namen.
        ''' </summary>
        Public Function EbeneNachName(Name As String) As WmsEbene
            If String.IsNullOrWhiteSpace(Name) _
                OrElse Wurzelebene Is Nothing _
                Then Return Nothing

            ' Matching ignores case and surrounding whitespace; when several layers share a name,
            ' the first in AlleEbenen order is returned.
            Dim Suchwort = Name.Trim.ToUpper

            For Each Ebene In Wurzelebene.AlleEbenen
                If Ebene.Name.Trim.ToUpper = Suchwort Then _
                    Return Ebene
            Next

            Return Nothing
        End Function

#End Region

#Region "Einlesen"

        ''' <summary>
        ''' Holt die Fähigkeiten eines WMS-Dienstes.
        ''' </summary>
        Public Shared Function Abrufen(
                   BasisAnschrift As String,
                   Optional Anmeldung As ICredentials = Nothing) _
                   As WmsFaehigkeiten

            If String.IsNullOrWhiteSpace(BasisAnschrift) Then
                Return Nothing
            End If

            ' The 1.1.1 request goes first, and the first readable description wins. A base
            ' address already containing VERSION= sends the same request in both rounds.
            Dim Versuche = {"1.1.1", "1.3.0"}

            For Each Versuch In Versuche

                Dim Ergebnis As WmsFaehigkeiten

                ' Any failure moves on to the next version: network, timeout, HTTP status, service
                ' error or unreadable XML. The cause is not kept, so only Nothing remains after
                ' the last attempt.
                Try
                    Dim Anschrift = ErgaenzeAnfrage(BasisAnschrift, Versuch)

                    Ergebnis = AusStrom(Hole(Anschrift, Anmeldung))
                Catch
                    'Bei falscher Fassungsangabe ist die Abweisung
                    'kein endgültiger Fehler. Es wird noch eine Weitere
                    'Fassung versucht.
                    Continue For
                End Try

                Return Ergebnis
            Next

            'Keine der Fassungen wurde vom Dienst angenommen.
            Return Nothing
        End Function

        ''' <summary>
        ''' Liest die Dienstdaten aus einem Datenstrom.
        ''' </summary>
        Public Shared Function AusStrom(Strom As IO.Stream) As WmsFaehigkeiten
            ' Callers need to catch only WmsAusnahme: other exceptions, including ones raised
            ' while interpreting a well-formed document, are wrapped with the "kein lesbares XML"
            ' message.
            If Strom Is Nothing Then Throw New WmsAusnahme(
                "Der Dienst hat nicht geantwortet.")

            Dim Leseeinstellungen = WmsFaehigkeiten.Leseeinstellungen

            Try
                Using Leser = Xml.XmlReader.Create(Strom, Leseeinstellungen)
                    Return AusXml(XDocument.Load(Leser))
                End Using
            Catch Ex As Exception
                If TypeOf Ex Is WmsAusnahme Then
                    'Eine eigene Ausnahme weiterleiten
                    Throw
                Else
                    'Andere Ausnahmen verpacken
                    Throw New WmsAusnahme(
                        "Die Antwort des Dienstes ist kein lesbares XML: " _
                        & Ex.Message)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Parsing DTDs lets documents with a DOCTYPE declaration be read, as 1.1.1 responses
        ''' commonly carry one; the default Prohibit would throw. With no resolver nothing external
        ''' is fetched, and entity expansion is capped at 10,000,000 characters.
        ''' </summary>
        Private Shared Function Leseeinstellungen() _
            As Xml.XmlReaderSettings

            Return New Xml.XmlReaderSettings With {
                .DtdProcessing = Xml.DtdProcessing.Parse,
                .XmlResolver = Nothing,
                .MaxCharactersFromEntities = 10000000
            }
        End Function

        ''' <summary>
        ''' Liest die Dienstdaten aus einem XML-Text.
        ''' </summary>
        Public Shared Function AusText(Text As String) As WmsFaehigkeiten
            If String.IsNullOrWhiteSpace(Text) Then Throw New WmsAusnahme(
                "Es liegt kein Dokument vor.")

            Dim Leseeinstellungen = WmsFaehigkeiten.Leseeinstellungen

            Try
                Using Textleser As New IO.StringReader(Text)
                    Using Leser = Xml.XmlReader.Create(Textleser, Leseeinstellungen)
                        Return AusXml(XDocument.Load(Leser))
                    End Using
                End Using
            Catch Ex As Exception
                If TypeOf Ex Is WmsAusnahme Then
                    'Eine eigene Ausnahme weiterleiten
                    Throw
                Else
                    'Andere Ausnahmen verpacken
                    Throw New WmsAusnahme(
                        "Der Text ist kein lesbares XML: " _
                        & Ex.Message)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Liest die Dienstdaten aus einem XML-Dokument.
        ''' </summary>
        Public Shared Function AusXml(Dokument As XDocument) As WmsFaehigkeiten
            If Dokument Is Nothing OrElse Dokument.Root Is Nothing Then _
                Throw New WmsAusnahme(
                "Es liegt kein Dokument vor.")

            Dim Wurzel = Dokument.Root
            ' Must run before the root name check, or an exception report would end as "not a WMS
            ' description" and the service's own message would be lost.
            PruefeAufDienstfehler(Wurzel)

            Select Case Wurzel.Name.LocalName
                ' WMT_MS_Capabilities is the root up to 1.1.1, WMS_Capabilities from 1.3.0. All
                ' later lookups use the root's namespace, so documents with and without a
                ' namespace read alike.
                Case "WMS_Capabilities", "WMT_MS_Capabilities"
                    'Das ist die richtige Wurzel für eine Dienstbeschreibung.

                Case Else
                    Throw New WmsAusnahme(
                         "Die Antwort ist keine Beschreibung eines WMS-Dienstes, " _
                         & $"sondern beginnt mit <{Wurzel.Name.LocalName}>.")
            End Select

            'Der Namensraum
            Dim Namensraum = Wurzel.Name.NamespaceName

            'Der zu befüllende Datensatz
            Dim Ergebnis As New WmsFaehigkeiten

            'Die Bezeichnung der Fassung
            Dim Fassungsangabe = Wurzel.Attribute(XName.Get("version"))
            ' Fassung must be set before LiesEbenen, which passes it to every top-level layer.
            If Fassungsangabe IsNot Nothing Then _
                Ergebnis.Fassung = WmsLeser.Fassung(Fassungsangabe.Value)

            'Die Allgemeinen Dienstdaten lesen
            Dim Dienstknoten = Wurzel.Element(XName.Get("Service",
                                                        Namensraum))
            ' Service, Capability and at least one readable Layer are required; a missing Request
            ' section is tolerated.
            If Dienstknoten Is Nothing Then _
                Throw WmsAusnahme.ElementFehlt(
                "Service")

            Ergebnis.Dienst = WmsDienst.AusXml(Dienstknoten, Namensraum)

            'Der Abschnitt der Dienstfähigkeiten
            Dim Fähigkeitenknoten = Wurzel.Element(XName.Get(
                "Capability", Namensraum))
            If Fähigkeitenknoten Is Nothing Then _
                Throw WmsAusnahme.ElementFehlt(
                "Capability")

            'Die Anforderungsmöglichkeiten
            Ergebnis.LiesAnforderungen(Fähigkeitenknoten, Namensraum)
            'Die verfügbaren Ebenen
            Ergebnis.LiesEbenen(Fähigkeitenknoten, Namensraum)

            'Fertig
            Return Ergebnis
        End Function

        ''' <summary>
        ''' Throws whenever the root is ServiceException or ServiceExceptionReport, else returns.
        ''' Names are compared without namespace; only the first ServiceException child is reported.
        ''' </summary>
        Private Shared Sub PruefeAufDienstfehler(Wurzel As XElement)
            Dim Ausnahme As XElement = Nothing

            Select Case Wurzel.Name.LocalName
                Case "ServiceException"
                    Ausnahme = Wurzel

                Case "ServiceExceptionReport"
                    Ausnahme = Wurzel _
                       .Elements _
                       .FirstOrDefault(
                       Function(Kind) Kind.Name.LocalName = "ServiceException")

                    'Auch ein Bericht ohne eigenes Ausnahmeelement wird ausgewertet.
                    If Ausnahme Is Nothing Then
                        ' The message is then the text of the whole report.
                        Ausnahme = Wurzel
                    End If

                Case Else
                    Return
            End Select

            'Die Art des Fehlers auswerten
            Dim Kennzeichen = ""
            Dim KennzeichenAngabe = Ausnahme.Attribute(XName.Get("code"))
            If KennzeichenAngabe IsNot Nothing Then Kennzeichen = KennzeichenAngabe.Value

            'Die Meldung auslesen
            Dim Meldung = Ausnahme.Value.Trim
            ' Value joins all descendant text; when that is blank, a fixed message is used.
            If Meldung = "" Then Meldung = "Der Dienst hat die Anfrage abgelehnt."

            'Die Ausnahme weiterleiten
            Throw New WmsAusnahme(Meldung, True, Kennzeichen)

        End Sub

        Private Sub LiesAnforderungen(Knoten As XElement,
                                      Namensraum As String)

            'Der Abschnitt mit den Anforderungsarten
            Dim AnforderungenKnoten = Knoten.Element(XName.Get("Request",
                                                               Namensraum))

            ' Without a Request section both addresses and both format lists stay empty.
            If AnforderungenKnoten Is Nothing Then Return

            'Zuerst werden Karten abgefragt
            Dim KartenAnforderung = AnforderungenKnoten.Element(XName.Get("GetMap",
                                                                          Namensraum))
            If KartenAnforderung IsNot Nothing Then

                'Die Anschrift für Kartenbilder
                KartenAnschrift = WmsFaehigkeiten.LiesAnschrift(
                    KartenAnforderung, Namensraum)

                'Die verfügbaren Kartenformate
                WmsFaehigkeiten.LiesFormate(KartenAnforderung,
                                            Namensraum,
                                            KartenFormate)
            End If

            'Danach werden Auskünfte abgefragt.
            Dim AuskunftAnforderung = AnforderungenKnoten.Element(XName.Get(
                "GetFeatureInfo",
                Namensraum))

            If AuskunftAnforderung IsNot Nothing Then

                'Die Anschrift für Auskünfte
                AuskunftAnschrift = WmsFaehigkeiten.LiesAnschrift(
                    AuskunftAnforderung, Namensraum)

                'Die verfügbaren Auskunftsformate
                WmsFaehigkeiten.LiesFormate(AuskunftAnforderung,
                                            Namensraum,
                                            AuskunftFormate)
            End If
        End Sub

        ''' <summary>
        ''' Returns the first non-blank Get address under HTTP, in DCPType order, or an empty
        ''' string; Post entries are never looked at.
        ''' </summary>
        Private Shared Function LiesAnschrift(
                      Knoten As XElement,
                      Namensraum As String) _
                      As String

            'In der Antwort des Dienstes wird die Anschrift in diesem
            'Umfang gefasst.
            For Each EndeKnoten In Knoten.Elements(XName.Get(
                                                   "DCPType", Namensraum))

                'Nur das HTTP-Protokoll wird verwendet.
                Dim HttpKnoten = EndeKnoten.Element(XName.Get("HTTP", Namensraum))
                If HttpKnoten Is Nothing Then Continue For

                'Es wird nur der Abruf mit Get unterstützt.
                Dim Abrufknoten = HttpKnoten.Element(XName.Get(
                                                      "Get", Namensraum))
                If Abrufknoten Is Nothing Then Continue For

                'Die Anschrift befindet sich hier.
                Dim Anschrift = WmsLeser.Anschrift(Abrufknoten, Namensraum)
                If Anschrift.Trim <> "" Then Return Anschrift
            Next

            Return ""
        End Function

        ''' <summary>
        ''' Appends to the given list. Duplicates are found after trimming but case-sensitively, so
        ''' "image/png" and "IMAGE/PNG" are both kept.
        ''' </summary>
        Private Shared Sub LiesFormate(Knoten As XElement,
                                       Namensraum As String,
                                       Formate As List(Of String))

            'Es werden alle Angaben gelesen, die dafür auswertbar sind.
            For Each FormatKnoten In Knoten.Elements(XName.Get("Format",
                                                               Namensraum))
                Dim Format = FormatKnoten.Value.Trim
                If Format = "" Then Continue For
                If Formate.Contains(Format) Then Continue For
                Formate.Add(Format)
            Next

        End Sub

        ''' <summary>
        ''' Top-level layers are read without a parent. Layers for which WmsEbene.AusXml returns
        ''' Nothing are skipped; if all are, the missing-Layer exception follows.
        ''' </summary>
        Private Sub LiesEbenen(Knoten As XElement,
                               Namensraum As String)

            'Die Ebenenknoten einlesen
            'sollten mehrere Ebenen auf der Wurzel liegen
            'wird eine Sammelebene dafür angelegt.
            Dim Wurzeln As New List(Of WmsEbene)

            For Each Ebenenknoten In Knoten.Elements(XName.Get(
                                                      "Layer", Namensraum))

                'Die Ebenen auslesen
                Dim Ebene = WmsEbene.AusXml(Ebenenknoten, Namensraum, Fassung, Nothing)
                If Ebene Is Nothing Then Continue For

                'Die gelesene Ebene registrieren.
                Wurzeln.Add(Ebene)
            Next

            Select Case Wurzeln.Count
                Case 0
                    Throw WmsAusnahme.ElementFehlt("Layer")

                Case 1
                    Wurzelebene = Wurzeln(0)

                Case Else
                    'Die oberste Ebene ist lediglich eine Sammelebene
                    'für die Oberebenen.
                    Wurzelebene = WmsEbene.AlsSammelebene(Wurzeln)

            End Select

        End Sub

#End Region

        ''' <summary>
        ''' Ergänzt die Anschrift eines Dienstes, sofern erforderlich,
        ''' um die Anfragedaten für die Abfrage der Beschreibung.
        ''' </summary>
        Friend Shared Function ErgaenzeAnfrage(
                BasisAnschrift As String,
                FassungsAngabe As String) _
            As String

            ' Example: a base without "?" and version "1.3.0" becomes base +
            ' "?Request=GetCapabilities&Version=1.3.0&Service=WMS". Parameters already in the base
            ' are kept, not duplicated.
            Dim Anschrift As New StringBuilder(
                BasisAnschrift.Trim)

            'Die "Request"-Angabe anfügen, sofern erforderlich.
            FuegeAn(Anschrift, "REQUEST=",
                    "Request=GetCapabilities")

            'Die "Version"-Angabe anfügen, sofern erforderlich.
            FuegeAn(Anschrift, "VERSION=",
                    "Version=" & FassungsAngabe)

            'Die "Service"-Angabe anfügen, sofern erforderlich.
            FuegeAn(Anschrift, "SERVICE=",
                    "Service=WMS")

            Return Anschrift.ToString
        End Function

        ''' <summary>
        ''' Any occurrence of the key, in any case and anywhere in the address, counts as present. A
        ''' base ending in "?" still gets "&amp;", giving "?&amp;".
        ''' </summary>
        Private Shared Sub FuegeAn(Anschrift As StringBuilder,
                                   Kennzeichen As String,
                                   Angabe As String)

            'Ist die Angabe schon vorhanden?
            If Anschrift.ToString.ToUpper.Contains(Kennzeichen) Then Return

            'Wird ein "?" benötigt?
            If Anschrift.ToString.Contains("?") Then

                'Es gibt schon mindestens eine Angabe,
                'also wird ein "&" vorangestellt.
                Anschrift.Append("&")
            Else

                'Es gibt noch keine Angabe, also wird ein "?" benötigt
                Anschrift.Append("?")
            End If

            'Die Angabe wird angefügt.
            Anschrift.Append(Angabe)
        End Sub

        ''' <summary>
        ''' Holt die Dienstbeschreibung als Datenstrom.
        ''' </summary>
        Private Shared Function Hole(Anschrift As String,
                                     Anmeldung As ICredentials) As IO.Stream

            KachelAbruf.StelleProtokollSicher()
            Using Anfrage As New HttpRequestMessage(HttpMethod.Get, Anschrift)

                Anfrage.Headers.TryAddWithoutValidation("User-Agent", Kennung)

                'Die Antwort soll nur kurz auf sich Warten lassen.
                Using Abbruch As New CancellationTokenSource(Frist)

                    Using Antwort = Verbindung.Sende(Anfrage, Anmeldung, Abbruch.Token)

                        ' A non-success status throws HttpRequestException, which Abrufen treats
                        ' like any rejection before trying the next version.
                        Antwort.EnsureSuccessStatusCode()

                        'Wir brauchen einen unabhängigen Datenstrom,
                        'da die Anfrage gleich verworfen wird.
                        Return New IO.MemoryStream(Antwort.Content.ReadAsByteArrayAsync.
                                                       GetAwaiter.
                                                       GetResult)
                    End Using
                End Using
            End Using
        End Function

    End Class

End Namespace
