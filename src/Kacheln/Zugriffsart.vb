Namespace Kacheln

    ''' <summary>
    ''' Unterscheidet die Formen des Zugangs zu den Kacheln.
    ''' </summary>
    Public Enum Zugriffsart

        ''' <summary>
        ''' Kacheln werden im Speicher verfügbar gehalten
        ''' und nur bei Bedarf aktualisiert.
        ''' </summary>
        SpeicherUndDienst

        ''' <summary>
        ''' Kacheln werden direkt aus dem Dienst geholt
        ''' und nicht im Speicher vorgehalten.
        ''' </summary>
        NurDienst

        ''' <summary>
        ''' Kacheln werden nur angezeigt, wenn sie im Speicher
        ''' vorliegen.
        ''' </summary>
        NurSpeicher

    End Enum

End Namespace
