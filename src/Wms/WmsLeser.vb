Imports System.Globalization
Imports System.Xml.Linq

Namespace Wms

''' <summary>
''' Hilft beim Auslesen der XML-Antwort eines WMS-Dienstes. XML-Antworten
''' enthalten je nach Fassung unterschiedliche Namensräume – deshalb
''' lesen alle Auslesecodes nach dem lokalen Namen und dem als Argument
''' übergebenen Namensraum, oder, falls kein Namensraum definiert ist,
''' nach dem namensraumlosen Namen.
''' </summary>
Friend NotInheritable Class WmsLeser

    Friend Const XLink As String = "http://www.w3.org/1999/xlink"

    Friend Const WmsNamensraum As String = "http://www.opengis.net/wms"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Liest den Text eines Eltern-Knotens für einen untergeordneten Knoten
    ''' aus. Wenn der untergeordnete Knoten nicht gefunden wird, wird ein
    ''' leerer Text zurückgegeben.
    ''' </summary>
    ''' <param name="Knoten">Eltern-Knoten.</param>
    ''' <param name="Name">Lokaler Name des Knotens, dessen Text
    ''' zurückgegeben werden soll.</param>
    ''' <param name="Namensraum">Namensraum des gesuchten Knotens.</param>
    Friend Shared Function Elementwert(Knoten As XElement, Name As String,
        Namensraum As String) As String

        If Knoten Is Nothing Then Return ""
        ' With an empty Namensraum, XName.Get yields a name without namespace, so answers that
        ' declare no namespace are read by the same code.
        Dim e = Knoten.Element(XName.Get(Name, Namensraum))
        If e Is Nothing Then Return ""
        Return e.Value
    End Function

    ''' <summary>
    ''' Liest eine Anschrift aus. Entweder durch einen Knoten namens
    ''' "OnlineResource" im WMS-Namensraum, der als Argument übergeben werden
    ''' kann, oder durch Auslesen eines Attributes „href” oder „xlink:href”
    ''' aus dem angegebenen Knoten.
    ''' </summary>
    Friend Shared Function Anschrift(Knoten As XElement, Namensraum As String) As String
        If Knoten Is Nothing Then Return ""

        ' Nach Onlineressource- oder href-Attribut suchen:
        Dim e = Knoten.Element(XName.Get("OnlineResource", Namensraum))
        ' Without an OnlineResource child the href is read from the given element itself.
        If e Is Nothing Then e = Knoten
        ' The xlink-qualified href wins over a plain href when both exist.
        Dim Link = e.Attribute(XName.Get("href", XLink))
        If Link Is Nothing Then Link = e.Attribute(XName.Get("href"))
        If Link Is Nothing Then Return ""
        Return Link.Value
    End Function

    ''' <summary>
    ''' Liest einen als Text eines untergeordneten Knotens hinterlegten
    ''' Zahlenwert aus. Wenn der Knoten Name im angegebenen Namensraum nicht
    ''' oder nicht mit einer Fließkommazahl aufgefunden werden kann, wird
    ''' False zurückgegeben.
    ''' </summary>
    Friend Shared Function Zahl(Knoten As XElement, Name As String, Namensraum As String,
        ByRef Wert As Double) As Boolean

        If Knoten Is Nothing Then Return False
        Dim e = Knoten.Element(XName.Get(Name, Namensraum))
        If e Is Nothing Then Return False
        ' Invariant culture keeps "0.5" readable under a German UI, where the comma is the decimal
        ' separator. On a parse failure TryParse sets Wert to 0 and returns False.
        Return Double.TryParse(e.Value, NumberStyles.Float, CultureInfo.InvariantCulture, Wert)
    End Function

    ''' <summary>
    ''' Liest einen als Wert eines Attributes des angegebenen namensraumlosen
    ''' Namens hinterlegten Zahlenwert aus. Wenn ein Attribut Name im
    ''' namensraumlosen Namensraum nicht oder nicht mit einer Fließkommazahl
    ''' aufgefunden werden kann, wird False zurückgegeben.
    ''' </summary>
    Friend Shared Function Attributzahl(Knoten As XElement, Name As String,
        ByRef Wert As Double) As Boolean

        If Knoten Is Nothing Then Return False
        ' Only attributes without namespace are matched.
        Dim e = Knoten.Attribute(XName.Get(Name))
        If e Is Nothing Then Return False
        Return Double.TryParse(e.Value, NumberStyles.Float, CultureInfo.InvariantCulture, Wert)
    End Function

    ''' <summary>
    ''' Prüft die übergebene Fassungsangabe, z. B. „1.1.1”, „1.3.0”, und gibt
    ''' sie als Konstante zurück.
    ''' </summary>
    ''' <param name="Angabe">Text, der die Fassung des WMS angibt, z. B. „1.1.1”.</param>
    Friend Shared Function Fassung(Angabe As String) As WmsFassung
        If String.IsNullOrWhiteSpace(Angabe) Then Return WmsFassung.Unbekannt
        ' "1.3" is accepted as a short form. Any other text, such as "1.3.1", yields Unbekannt,
        ' and the layer reader then takes EPSG boxes as longitude first.
        Select Case Angabe.Trim
            Case "1.0.0", "1.0.7" : Return WmsFassung.Fassung100
            Case "1.1.0" : Return WmsFassung.Fassung110
            Case "1.1.1" : Return WmsFassung.Fassung111
            Case "1.3", "1.3.0" : Return WmsFassung.Fassung130
        End Select
        Return WmsFassung.Unbekannt
    End Function

    ''' <summary>
    ''' Fügt Kennungen – zum Beispiel Koordinatensystemkennungen – zur
    ''' übergebenen Liste hinzu. Die Kennungen in der Angabe werden an
    ''' Leerzeichen, Tabulatoren und Zeilenumbrüchen als Trennzeichen getrennt.
    ''' Wenn eine Kennung bereits in der Liste vorhanden ist, wird sie nicht
    ''' doppelt hinzugefügt.
    ''' </summary>
    Friend Shared Sub FuegeKennungenAn(Liste As List(Of String), Angabe As String)
        If Liste Is Nothing OrElse String.IsNullOrWhiteSpace(Angabe) Then Return
        ' RemoveEmptyEntries drops the empty pieces left by runs of separators, e.g. "EPSG:4326
        ' CRS:84" gives exactly two entries.
        For Each Kennung In Angabe.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf},
            StringSplitOptions.RemoveEmptyEntries)

            Dim Eintrag = Kennung.Trim
            If Eintrag = "" Then
            Else
                ' The comparison is case-sensitive, so "EPSG:4326" and "epsg:4326" are both kept.
                If Liste.Contains(Eintrag) Then Continue For
                Liste.Add(Eintrag)
            End If
        Next
    End Sub

End Class

End Namespace
