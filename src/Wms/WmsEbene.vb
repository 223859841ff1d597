Imports System.Xml.Linq
Imports NORNERIO.Standard.WebTile.Geometrie

Namespace Wms

''' <summary>
''' Beschreibt eine Ebene einer WMS-Ressource.
''' </summary>
Public NotInheritable Class WmsEbene

    Private Const Nachkommastellen As Integer = 6

    ' Diagonale eines Bildpunkts in Metern (3779,5296 Bildpunkte je Meter),
    ' zur Umrechnung zwischen Maßstabsnennern und ScaleHint-Angaben.
    Private Shared ReadOnly BildpunktDiagonale As Double = Math.Sqrt(2) / 3779.5296

    ''' <summary>
    ''' Ruft den Namen des Datensatzes ab oder legt ihn fest.
    ''' </summary>
    Public Property Name As String = ""

    ''' <summary>
    ''' Ruft einen Titeltext ab, der Anwendern eine Auswahl zwischen den
    ''' in der Ebene vorhandenen Datensätzen ermöglicht, oder legt ihn fest.
    ''' </summary>
    Public Property Titel As String = ""

    ''' <summary>
    ''' Ruft einen optionalen Beschreibungstext ab, der die Ebene
    ''' charakterisiert, oder legt ihn fest. Anwendungen können den
    ''' Beschreibungstext als Langbeschreibung aufbereiten, um Anwendern eine
    ''' Auswahl anzubieten.
    ''' </summary>
    Public Property Beschreibung As String = ""

    ''' <summary>
    ''' Ruft ab, ob Informationsabfragen (GetFeatureInfo) für die Ebene
    ''' zulässig sind, oder legt dies fest.
    ''' </summary>
    Public Property Abfragbar As Boolean

    ''' <summary>
    ''' Ruft Bezeichner der durch diesen Datensatz unterstützten WGS- und
    ''' EPSG-Koordinatensysteme ab.
    ''' </summary>
    Public ReadOnly Property Koordinatensysteme As New List(Of String)

    ''' <summary>
    ''' Ruft die über diesen Datensatz verfügbaren Ausdehnungen ab.
    ''' </summary>
    Public ReadOnly Property Ausdehnungen As New List(Of WmsAusdehnung)

    ''' <summary>
    ''' Liefert die über diesen Datensatz verfügbaren Darstellungsvarianten
    ''' zurück.
    ''' </summary>
    Public ReadOnly Property Darstellungen As New List(Of WmsDarstellung)

    ''' <summary>
    ''' Ruft die Unterebenen des Datensatzes ab.
    ''' </summary>
    Public ReadOnly Property Unterebenen As New List(Of WmsEbene)

    ''' <summary>
    ''' Ruft die geographische Ausdehnung der Ebene in Länge und Breite ab
    ''' oder legt sie fest. Fehlt die Angabe, wird sie von der übergeordneten
    ''' Ebene übernommen. Nothing, wenn keine Ausdehnung bekannt ist.
    ''' </summary>
    Public Property GeographischeAusdehnung As RechteckLatLng?

    ''' <summary>
    ''' Ruft den kleinsten Maßstabsnenner ab, ab dem der Datensatz der Ebene
    ''' angezeigt wird, oder legt ihn fest. Nothing, wenn keine Grenze
    ''' angegeben ist.
    ''' </summary>
    Public Property MassstabMin As Double?

    ''' <summary>
    ''' Ruft den größten Maßstabsnenner ab, bis zu dem der Datensatz der Ebene
    ''' angezeigt wird, oder legt ihn fest. Nothing, wenn keine Grenze
    ''' angegeben ist.
    ''' </summary>
    Public Property MassstabMax As Double?

    ''' <summary>
    ''' Ruft die dem kleinsten Maßstabsnenner entsprechende
    ''' Bildpunktdiagonale (ScaleHint min) ab.
    ''' </summary>
    Public ReadOnly Property ScaleHintMin As Double?
        Get
            If Not MassstabMin.HasValue Then Return Nothing
            Return MassstabMin.Value * BildpunktDiagonale
        End Get
    End Property

    ''' <summary>
    ''' Ruft die dem größten Maßstabsnenner entsprechende
    ''' Bildpunktdiagonale (ScaleHint max) ab.
    ''' </summary>
    Public ReadOnly Property ScaleHintMax As Double?
        Get
            If Not MassstabMax.HasValue Then Return Nothing
            Return MassstabMax.Value * BildpunktDiagonale
        End Get
    End Property

    ''' <summary>
    ''' Gibt an, ob die Ebene abgerufen, das heißt als Datensatz angefordert
    ''' werden kann. Ebenen ohne Datensatzname dienen nur der Gruppierung.
    ''' </summary>
    Public ReadOnly Property IstAbrufbar As Boolean
        Get
            ' A name of only whitespace counts as not retrievable.
            Return Name.Trim <> ""
        End Get
    End Property

    ''' <summary>
    ''' Instances come only from AusXml and AlsSammelebene.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Erzeugt aus einem als Layer-Element vorliegenden XML-Knoten ein Objekt.
    ''' </summary>
    ''' <param name="Knoten">XML-Knoten der Ebene, der als Element vorliegt.</param>
    ''' <param name="Namensraum">Namensraums des WMS, der zur Auflösung
    ''' elementgebundener Namen benötigt wird.</param>
    ''' <param name="Eltern">Optionales Objekt der übergeordneten
    ''' WMS-Ebene. Wenn ein Eltern-Objekt übergeben wird, werden von diesem
    ''' nicht angegebene Ausdehnungen, Koordinatensysteme und Styles geerbt.</param>
    Friend Shared Function AusXml(Knoten As XElement, Namensraum As String,
        Fassung As WmsFassung, Eltern As WmsEbene) As WmsEbene
        If Knoten Is Nothing Then Return Nothing

        Dim e = New WmsEbene With {
            .Name = WmsLeser.Elementwert(Knoten, "Name", Namensraum),
            .Titel = WmsLeser.Elementwert(Knoten, "Title", Namensraum),
            .Beschreibung = WmsLeser.Elementwert(Knoten, "Abstract", Namensraum)
        }

        ' Abfragbarkeit auswerten oder von der übergeordneten Ebene übernehmen:
        Dim AbfragbarAngabe = Knoten.Attribute(XName.Get("queryable"))
        If AbfragbarAngabe IsNot Nothing Then
            ' Only the exact text "1" means queryable. "0", "true" or "" give False and still
            ' override the parent.
            e.Abfragbar = AbfragbarAngabe.Value = "1"
        ElseIf Eltern IsNot Nothing Then
            ' Without attribute and without parent the layer stays not queryable.
            e.Abfragbar = Eltern.Abfragbar
        End If

        ' Koordinatensysteme einlesen:
        For Each Kennung In Knoten.Elements(XName.Get("CRS", Namensraum))
            WmsLeser.FuegeKennungenAn(e.Koordinatensysteme, Kennung.Value)
        Next Kennung
        For Each Kennung In Knoten.Elements(XName.Get("SRS", Namensraum))
            WmsLeser.FuegeKennungenAn(e.Koordinatensysteme, Kennung.Value)
        Next Kennung

        ' Ausdehnungen und Darstellungen einlesen:
        For Each KnotenAusdehnung In Knoten.Elements(XName.Get("BoundingBox", Namensraum))
            Dim Ausdehnung = WmsAusdehnung.AusXml(KnotenAusdehnung)
            If Ausdehnung IsNot Nothing Then e.Ausdehnungen.Add(Ausdehnung)
        Next KnotenAusdehnung
        For Each KnotenDarstellung In Knoten.Elements(XName.Get("Style", Namensraum))
            Dim Darstellung = WmsDarstellung.AusXml(KnotenDarstellung, Namensraum)
            If Darstellung IsNot Nothing Then e.Darstellungen.Add(Darstellung)
        Next KnotenDarstellung

        ' Allgemeine geographische Ausdehnung zuweisen:
        e.GeographischeAusdehnung = LiesGeographischeAusdehnung(
            Knoten, Namensraum, Fassung, e)

        ' Read before ErbeVon, so the layer's own scale limits win and the parent's only fill
        ' gaps.
        LiesMassstab(Knoten, Namensraum, e)

        ' Inheritance happens before the child layers are read, so each child receives this
        ' layer's own plus inherited values and passes them further down.
        If Eltern IsNot Nothing Then e.ErbeVon(Eltern)

        For Each Unterebene In Knoten.Elements(XName.Get("Layer", Namensraum))
            Dim u = WmsEbene.AusXml(Unterebene, Namensraum, Fassung, e)
            If u IsNot Nothing Then e.Unterebenen.Add(u)
        Next Unterebene

        Return e
    End Function

    ''' <summary>
    ''' Erzeugt eine Sammelebene zu einer vorhandenen Ebenenmenge.
    ''' </summary>
    ''' <param name="Ebenen">Liste mit Ebene, die zur Unterebene der
    ''' Sammelebene zählen.</param>
    Friend Shared Function AlsSammelebene(Ebenen As List(Of WmsEbene)) As WmsEbene
        ' Has no Name, so IstAbrufbar is False. The given layers are neither copied nor given
        ' inherited values.
        Dim Ergebnis = New WmsEbene With {.Titel = "Ebenen"}
        If Ebenen IsNot Nothing Then Ergebnis.Unterebenen.AddRange(Ebenen)
        Return Ergebnis
    End Function

    ' Erbt Ausdehnung, Projekt und Style von einer Ebene, wenn in dieser
    ' keine Angaben vorhanden sind.
    Private Sub ErbeVon(Eltern As WmsEbene)
        ' Parent entries are appended after the layer's own and are the same objects, not copies,
        ' so a change to an inherited box or style shows in both layers.
        For Each Projekt In Eltern.Koordinatensysteme
            If Not Koordinatensysteme.Contains(Projekt) Then
                Koordinatensysteme.Add(Projekt)
            End If
        Next Projekt
        For Each Ausdehnung In Eltern.Ausdehnungen
            ' A child box with the same Kennung replaces the parent's. The match is exact and
            ' case-sensitive.
            If Not Ausdehnungen.Exists(Function(Eigene) Eigene.Kennung = Ausdehnung.Kennung) Then
                Ausdehnungen.Add(Ausdehnung)
            End If
        Next Ausdehnung
        For Each Darstellung In Eltern.Darstellungen
            ' Styles match by Name only, so an unnamed parent style is skipped when the child has
            ' an unnamed style too.
            If Not Darstellungen.Exists(Function(Eigene) Eigene.Name = Darstellung.Name) Then
                Darstellungen.Add(Darstellung)
            End If
        Next Darstellung
        ' Nullable structure, so the parent's rectangle is copied by value.
        If Not GeographischeAusdehnung.HasValue Then GeographischeAusdehnung = Eltern.GeographischeAusdehnung
        If Not MassstabMin.HasValue Then MassstabMin = Eltern.MassstabMin
        If Not MassstabMax.HasValue Then MassstabMax = Eltern.MassstabMax
    End Sub

    ' Liest die geographische Ausdehnung aus.
    Private Shared Function LiesGeographischeAusdehnung(Knoten As XElement,
        Namensraum As String, Fassung As WmsFassung, Ebene As WmsEbene) As RechteckLatLng?

        ' Geographische Ausdehnung feststellen, bevorzugt EX_-Element:
        Dim AusdehnungsKnoten = Knoten.Element(XName.Get("EX_GeographicBoundingBox", Namensraum))
        ' All four edges must be readable. Otherwise LatLonBoundingBox and then the BoundingBox
        ' list are tried.
        If AusdehnungsKnoten IsNot Nothing Then
            Dim w As Double
            Dim o As Double
            Dim s As Double
            Dim n As Double
            If WmsLeser.Zahl(AusdehnungsKnoten, "westBoundLongitude", Namensraum, w) AndAlso
                WmsLeser.Zahl(AusdehnungsKnoten, "eastBoundLongitude", Namensraum, o) AndAlso
                WmsLeser.Zahl(AusdehnungsKnoten, "southBoundLatitude", Namensraum, s) AndAlso
                WmsLeser.Zahl(AusdehnungsKnoten, "northBoundLatitude", Namensraum, n) Then

                ' AusKanten is called in the order west, north, east, south throughout.
                Return RechteckLatLng.AusKanten(w, n, o, s)
            End If
        End If

        ' Andernfalls das Element LatLonBoundingBox auswerten:
        AusdehnungsKnoten = Knoten.Element(XName.Get("LatLonBoundingBox", Namensraum))
        If AusdehnungsKnoten IsNot Nothing Then
            Dim Ausdehnung = WmsAusdehnung.AusLatLonXml(AusdehnungsKnoten)
            If Ausdehnung IsNot Nothing Then
                Return RechteckLatLng.AusKanten(
                    Ausdehnung.MinX, Ausdehnung.MaxY,
                    Ausdehnung.MaxX, Ausdehnung.MinY)
            End If
        End If

        ' Bevorzugt das WGS-Koordinatensystem CRS:84 verwenden. Wenn dieses
        ' nicht vorkommt, EPSG-Koordinatensysteme nachschlagen, die wie WGS
        ' gelesen werden können:
        Dim Ausdehnung1 = Ebene.Ausdehnungen.Find(
            Function(Eintrag) Eintrag.Kennung.Trim.ToUpper = "CRS:84")
        If Ausdehnung1 IsNot Nothing Then
            Return RechteckLatLng.AusKanten(
                Ausdehnung1.MinX, Ausdehnung1.MaxY,
                Ausdehnung1.MaxX, Ausdehnung1.MinY)
        End If

        Dim Ausdehnung2 = Ebene.Ausdehnungen.Find(
            Function(Eintrag)
                Dim Projekt = Eintrag.Kennung.Trim.ToUpper
                Return Projekt = "EPSG:4326" OrElse Projekt = "EPSG:4258"
            End Function)
        If Ausdehnung2 IsNot Nothing Then
            ' Only Fassung130 swaps axes, while Unbekannt and older versions read X as longitude.
            ' Example for 1.3.0: minx=47 miny=5 maxx=55 maxy=15 gives west 5, north 55, east 15,
            ' south 47.
            If Fassung = WmsFassung.Fassung130 Then
                ' Breite zuerst:
                Return RechteckLatLng.AusKanten(Ausdehnung2.MinY, Ausdehnung2.MaxX,
                                                Ausdehnung2.MaxY, Ausdehnung2.MinX)
            Else
                Return RechteckLatLng.AusKanten(Ausdehnung2.MinX, Ausdehnung2.MaxY,
                                                Ausdehnung2.MaxX, Ausdehnung2.MinY)
            End If
        Else
            ' Returning Nothing lets ErbeVon fill the extent from the parent.
            Return Nothing
        End If
    End Function

    ' Liest die Maßstabsabgrenzungen einer Ebene und einer eingebetteten
    ' ScaleHint-Deklaration aus.
    Private Shared Sub LiesMassstab(Knoten As XElement, Namensraum As String,
        Ebene As WmsEbene)

        Dim Wert As Double
        ' Wert is reused between reads. A failed read returns False, so the 0 left in Wert is
        ' never assigned.
        If WmsLeser.Zahl(Knoten, "MinScaleDenominator", Namensraum, Wert) Then
            Ebene.MassstabMin = Wert
        End If
        If WmsLeser.Zahl(Knoten, "MaxScaleDenominator", Namensraum, Wert) Then
            Ebene.MassstabMax = Wert
        End If

        ' Nach eingebetteter ScaleHint-Deklaration suchen:
        Dim Einbettung = Knoten.Element(XName.Get("ScaleHint", Namensraum))
        If Einbettung Is Nothing Then Return
        ' A MinScaleDenominator read above takes precedence, and ScaleHint only fills a missing
        ' limit.
        If Not Ebene.MassstabMin.HasValue AndAlso
            WmsLeser.Attributzahl(Einbettung, "min", Wert) Then
            ' Inverse of ScaleHintMin, with rounding to six decimals to trim floating-point
            ' residue. Example: ScaleHint 0.5 gives about 1336.27.
            Ebene.MassstabMin = Math.Round(Wert / BildpunktDiagonale, Nachkommastellen)
        End If
        If Not Ebene.MassstabMax.HasValue AndAlso
            WmsLeser.Attributzahl(Einbettung, "max", Wert) Then
            Ebene.MassstabMax = Math.Round(Wert / BildpunktDiagonale, Nachkommastellen)
        End If
    End Sub

    ''' <summary>
    ''' Ruft alle Ebenen hierarchisch, beginnend mit der aktuellen Ebene, ab.
    ''' </summary>
    Public Function AlleEbenen() As List(Of WmsEbene)
        ' Depth-first pre-order, so each layer precedes its sub-layers.
        Dim Ergebnis As New List(Of WmsEbene) From {Me}
        For Each Ebene In Unterebenen
            Ergebnis.AddRange(Ebene.AlleEbenen)
        Next
        Return Ergebnis
    End Function

    ''' <summary>
    ''' Gibt eine Textdarstellung des Datensatzes zurück.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Name.Trim = "" Then Return Titel
        Return Titel & " (" & Name & ")"
    End Function

End Class

End Namespace
