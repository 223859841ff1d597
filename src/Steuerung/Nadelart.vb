Namespace Steuerung

    ''' <summary>
    ''' Unterscheidet die verschiedenen verfügbaren Nadelgrafiken
    ''' als Markierung der Adresssuchtreffer.
    ''' </summary>
    Public Enum Nadelart

        ''' <summary>
        ''' Nadel mit rotem Kopf.
        ''' </summary>
        Rot

        ''' <summary>
        ''' Nadel mit grünem Kopf.
        ''' </summary>
        Gruen

        ''' <summary>
        ''' Nadel mit rotem kleinen Kopf.
        ''' </summary>
        RotKlein

        ''' <summary>
        ''' Nadel mit blauem kleinen Kopf.
        ''' </summary>
        BlauKlein

        ''' <summary>
        ''' Pfeil als Markierung.
        ''' </summary>
        Pfeil

        ''' <summary>
        ''' Kreuz als Markierung.
        ''' </summary>
        Kreuz

        ''' <summary>
        ''' Kreis als Markierung.
        ''' </summary>
        Kreis

        ''' <summary>
        ''' Markierung ohne Grafik.
        ''' </summary>
        Ohne

    End Enum

End Namespace
