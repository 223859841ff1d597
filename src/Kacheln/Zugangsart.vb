Namespace Kacheln

    ''' <summary>
    ''' Unterscheidet die Formen des Zugangs zu Kartendiensten.
    ''' </summary>
    Public Enum Zugangsart

        ''' <summary>
        ''' Der Dienst ist ohne Anmeldung zugänglich.
        ''' </summary>
        Ohne

        ''' <summary>
        ''' Der Dienst liefert Kacheln auch ohne Anfragemarke,
        ''' eine Anmeldung mit Anfragemarke ist aber möglich.
        ''' </summary>
        ZugangOderMarke

        ''' <summary>
        ''' Der Dienst liefert Kacheln nur bei Vorlage einer Anfragemarke.
        ''' </summary>
        Marke

    End Enum

End Namespace
