Namespace Steuerung

    ''' <summary>
    ''' Nennt die unterstützte Art der Anzeige
    ''' von Hinweistexten zu einem Kartenmotiv.
    ''' </summary>
    Public Enum HinweisArt

        ''' <summary>
        ''' Der Hinweis wird bei Mauskontakt zum Motiv eingeblendet.
        ''' </summary>
        BeiBeruehrung

        ''' <summary>
        ''' Der Hinweis wird immer eingeblendet.
        ''' </summary>
        Immer

        ''' <summary>
        ''' Der Hinweis wird unterdrückt.
        ''' </summary>
        Nie

    End Enum

End Namespace
