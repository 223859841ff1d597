Imports System.Xml.Linq

Namespace Wms

''' <summary>
''' Beschreibt die Darstellung eines Datensatzes als Vektor- oder
''' Rastergrafik über WMS.
''' </summary>
Public NotInheritable Class WmsDarstellung

    ''' <summary>
    ''' Ruft den Namen der Darstellung ab oder legt ihn fest. Der Name wird
    ''' zum Anfordern dieser Darstellung verwendet.
    ''' </summary>
    Public Property Name As String = ""

    ''' <summary>
    ''' Ruft einen Titeltext ab, der Anwendern eine Auswahl zwischen den
    ''' Darstellungen der Ebene ermöglicht, oder legt ihn fest.
    ''' </summary>
    Public Property Titel As String = ""

    ''' <summary>
    ''' Ruft einen optionalen Beschreibungstext für die Darstellung ab oder
    ''' legt ihn fest. Anwendungen können den Beschreibungstext als
    ''' Langbeschreibung aufbereiten, um Anwendern eine Auswahl anzubieten.
    ''' </summary>
    Public Property Beschreibung As String = ""

    ''' <summary>
    ''' Ruft die optionale Anschrift einer Legendengrafik ab oder legt sie
    ''' fest.
    ''' </summary>
    Public Property LegendeAnschrift As String = ""

    ''' <summary>
    ''' Erzeugt aus einem als Style-Element vorliegenden XML-Knoten ein Objekt.
    ''' </summary>
    ''' <param name="Knoten">XML-Knoten als XElement</param>
    ''' <param name="Namensraum">Namensraum des WMS</param>
    Friend Shared Function AusXml(Knoten As XElement, Namensraum As String) As WmsDarstellung
        ' A Nothing node yields Nothing, which callers skip.
        If Knoten Is Nothing Then Return Nothing

        ' A missing Name, Title or Abstract becomes "", never Nothing, so ErbeVon can compare
        ' names and ToString returns text.
        Dim Ergebnis = New WmsDarstellung With {
            .Name = WmsLeser.Elementwert(Knoten, "Name", Namensraum),
            .Titel = WmsLeser.Elementwert(Knoten, "Title", Namensraum),
            .Beschreibung = WmsLeser.Elementwert(Knoten, "Abstract", Namensraum)
        }

        ' Nach Legendeninformationen suchen:
        Dim Legende = Knoten.Element(XName.Get("LegendURL", Namensraum))
        If Legende IsNot Nothing Then
            ' Reads the href from an OnlineResource child, or from LegendURL itself when that
            ' child is missing.
            Ergebnis.LegendeAnschrift = WmsLeser.Anschrift(Legende, Namensraum)
        End If

        Return Ergebnis
    End Function

    ''' <summary>
    ''' Gibt eine Textdarstellung des Style-Namens zurück.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Empty for a style without Name.
        Return Name
    End Function

End Class

End Namespace
