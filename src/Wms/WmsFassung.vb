Namespace Wms

    ''' <summary>
    ''' Fassungsangaben eines WMS-Dienstes in ihrer Kennzahlform.
    ''' </summary>
    Public Enum WmsFassung

        ''' <summary>
        ''' Zero makes Unbekannt the default; other values are the version digits without dots, e.g.
        ''' 1.1.1 as 111.
        ''' </summary>
        Unbekannt = 0

        ''' <summary>
        ''' Fassung 1.0.0.
        ''' </summary>
        Fassung100 = 100

        ''' <summary>
        ''' Fassung 1.1.0.
        ''' </summary>
        Fassung110 = 110

        ''' <summary>
        ''' Fassung 1.1.1.
        ''' </summary>
        Fassung111 = 111

        ''' <summary>
        ''' Fassung 1.3.0.
        ''' </summary>
        Fassung130 = 130
    End Enum

End Namespace
