Imports NORNERIO.Standard.WebTile.Geometrie

Namespace Kacheln

    ''' <summary>
    ''' Stellt die Schnittstelle zu einem Speicher bereit,
    ''' der Bildkacheln zwischenspeicher und wieder ausgeben kann.
    ''' </summary>
    Public Interface IKachelSpeicher

        ''' <summary>
        ''' Bietet den Bildinhalt einer gespeicherten Kachel wieder an.
        ''' </summary>
        ''' <param name="Dienst">Eine Kennung für den Dienst,
        ''' dem die Kachel entstammt.</param>
        ''' <param name="Kachel">Die Kachelposition.</param>
        ''' <param name="Zoom">Der Zoomfaktor.</param>
        ''' <returns>Der Bildinhalt der Kachel oder Nothing,
        ''' wenn keine solche Kachel vorliegt.</returns>
        Function Lies(Dienst As Guid,
                      Kachel As KachelPunkt,
                      Zoom As Integer) As Byte()

        ''' <summary>
        ''' Legt den Inhalt einer Kachel im Speicher ab.
        ''' </summary>
        ''' <param name="Dienst">Eine Kennung für den Dienst,
        ''' dem die Kachel entstammt.</param>
        ''' <param name="Kachel">Die Kachelposition.</param>
        ''' <param name="Zoom">Der Zoomfaktor.</param>
        ''' <param name="Daten">Die Bilddaten, die abgelegt werden sollen.</param>
        ''' <returns>True, wenn die Daten gespeichert wurden.</returns>
        Function Schreib(Dienst As Guid,
                         Kachel As KachelPunkt,
                         Zoom As Integer,
                         Daten As Byte()) As Boolean

        ''' <summary>
        ''' Entfernt Kacheln aus dem Speicher.
        ''' </summary>
        ''' <param name="Dienst">Eine Kennung für den Dienst,
        ''' dem die Kacheln entstammen. Wenn der Wert
        ''' Nothing gegeben wird, so werden alle Kacheln entfernt.</param>
        ''' <returns>Die Anzahl der gelöschten Kacheln.</returns>
        Function Leere(Optional Dienst As Guid = Nothing) As Integer

    End Interface

End Namespace
