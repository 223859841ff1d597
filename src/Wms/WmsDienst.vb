Namespace Wms

    ''' <summary>
    ''' Beschreibt den Dienst mit seinen Daten für die Anzeige.
    ''' </summary>
    Public NotInheritable Class WmsDienst


#Region "Eigenschaften"

        ''' <summary>
        ''' Ein gut lesbarer Titel des Dienstes.
        ''' </summary>
        Public Property Titel As String = ""

        ''' <summary>
        ''' Eine Beschreibung des Dienstes.
        ''' </summary>
        Public Property Beschreibung As String = ""

        ''' <summary>
        ''' Hinweise zu Gebühren für die Nutzung des Dienstes.
        ''' </summary>
        Public Property Gebuehren As String = ""

        ''' <summary>
        ''' Hinweise zu Nutzungsbedingungen des Dienstes.
        ''' </summary>
        Public Property Nutzungsbedingungen As String = ""

        ''' <summary>
        ''' Eine Anschrift für den Zugang zum Dienst.
        ''' </summary>
        Public Property Anschrift As String = ""

        ''' <summary>
        ''' Die maximal zulässige Anzahl an Ebenen in einer Anfrage des Dienstes.
        ''' Ist nichts angegeben, so liegt keine solche Beschränkung vor.
        ''' </summary>
        Public Property EbenenGrenze As Integer?

        ''' <summary>
        ''' Die maximalen Pixelbreite für die Bilder des Dienstes.
        ''' Ist nichts angegeben, so liegt keine solche Beschränkung vor.
        ''' </summary>
        Public Property MaxBreite As Integer?

        ''' <summary>
        ''' Die maximalen Pixelhöhe für die Bilder des Dienstes.
        ''' Ist nichts angegeben, so liegt keine solche Beschränkung vor.
        ''' </summary>
        Public Property MaxHoehe As Integer?

#End Region

#Region "XML-Antwort"

        ''' <summary>
        ''' Returns Nothing for a missing node. Each limit is looked up only as a direct child of
        ''' the service node, in the document's namespace.
        ''' </summary>
        Friend Shared Function AusXml(Knoten As XElement, Namensraum As String) _
            As WmsDienst

            If Knoten Is Nothing Then Return Nothing

            Dim Ergebnis As New WmsDienst With {
                .Titel = WmsLeser.Elementwert(Knoten, "Title", Namensraum),
                .Beschreibung = WmsLeser.Elementwert(Knoten, "Abstract", Namensraum),
                .Gebuehren = WmsLeser.Elementwert(Knoten, "Fees", Namensraum),
                .Nutzungsbedingungen = WmsLeser.Elementwert(Knoten, "AccessConstraints", Namensraum),
                .Anschrift = WmsLeser.Anschrift(Knoten, Namensraum),
                .EbenenGrenze = GanzeZahl(Knoten, "LayerLimit", Namensraum),
                .MaxBreite = GanzeZahl(Knoten, "MaxWidth", Namensraum),
                .MaxHoehe = GanzeZahl(Knoten, "MaxHeight", Namensraum)
            }

            Return Ergebnis
        End Function

        Private Shared Function GanzeZahl(Knoten As XElement,
                                          Name As String,
                                          Namensraum As String) _
            As Integer?

            ' A missing element, or a value that is not a plain integer such as "1.5" or one
            ' beyond the Int32 range, gives Nothing, which the properties read as no limit.
            Dim Daten = Knoten.Element(XName.Get(Name, Namensraum))
            If Daten Is Nothing Then Return Nothing

            Dim Zahl As Integer
            ' Surrounding whitespace and a leading sign are accepted; a negative number is
            ' returned as read.
            If Not Integer.TryParse(Daten.Value,
                                    Globalization.NumberStyles.Integer,
                                    Globalization.CultureInfo.InvariantCulture,
                                    Zahl) _
                Then _
                Return Nothing

            Return Zahl

        End Function

#End Region

        ''' <summary>
        ''' Windows Forms list controls without a display member show the service by this title.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Titel
        End Function

    End Class

End Namespace
