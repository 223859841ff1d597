Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Provider
Imports System
Imports System.Collections.Generic
Imports System.Globalization

Namespace Kacheln
    ''' <summary>
    ''' Hilft dabei, die Kacheln verschiedener Geo-Webdienste in einer Zwischenspeicherung zu sammeln und zuzustellen.
    ''' </summary>
    Public NotInheritable Class Kachelverwalter
        ''' <summary>
        ''' Keeps at most 400 tiles in memory and drops the least recently used first.
        ''' </summary>
        Private Const Vorrat As Integer = 400
        ''' <summary>
        ''' _Reihenfolge and _Vorgehalten always hold the same keys. The front is the least recently
        ''' used, the end the most recent.
        ''' </summary>
        Private ReadOnly _Reihenfolge As New LinkedList(Of String)
        Private ReadOnly _Vorgehalten As New Dictionary(Of String, Byte())
        Private ReadOnly _Sperre As New Object

        Public Property Speicher As IKachelSpeicher

        ''' <summary>
        ''' Bestimmt, wie nach einer Kachel gesucht wird.
        ''' </summary>
        Public Property Zugriff As Zugriffsart = Zugriffsart.SpeicherUndDienst

        ''' <summary>
        ''' Behält die zuletzt abgerufenen Kacheln im Arbeitsspeicher vor, damit sie bei einem
        ''' Verschieben der Arbeitsfläche und einem Wechsel des Zoomfaktors nicht erneut von der Platte
        ''' gelesen werden müssen.
        ''' </summary>
        Public Property ArbeitsspeicherNutzen As Boolean = True

        Public Sub New()
        End Sub

        Public Sub New(Speicher As IKachelSpeicher)
            Me.Speicher = Speicher
        End Sub

        Public Function HoleKachel(Dienst As WebTileProvider, Kachel As KachelPunkt, Zoom As Integer) As Byte()
            If (Dienst Is Nothing) Then Return Nothing
            Dim Kennzeichen As String = Kennzeichnen(Dienst.KachelKennung, Kachel, Zoom)

            ' The memory cache is consulted even in NurDienst mode.
            If (ArbeitsspeicherNutzen) Then
                Dim AusVorrat As Byte() = AusArbeitsspeicher(Kennzeichen)
                If (AusVorrat IsNot Nothing) Then Return AusVorrat
            End If

            If (Zugriff <> Zugriffsart.NurDienst AndAlso Speicher IsNot Nothing) Then
                Dim AusZwischenspeicher As Byte() = Speicher.Lies(Dienst.KachelKennung, Kachel, Zoom)
                ' An empty array counts as a miss and falls through to the service.
                If (AusZwischenspeicher IsNot Nothing AndAlso AusZwischenspeicher.Length > 0) Then
                    LegeInArbeitsspeicher(Kennzeichen, AusZwischenspeicher)
                    Return AusZwischenspeicher
                End If
            End If

            ' NurSpeicher never contacts the service, so a miss returns Nothing.
            If (Zugriff = Zugriffsart.NurSpeicher) Then Return Nothing

            Dim AusDienst As Byte() = Dienst.HoleKachel(Kachel, Zoom)
            ' An empty or missing answer is stored nowhere, so the next call asks the service
            ' again.
            If (AusDienst Is Nothing OrElse AusDienst.Length = 0) Then Return Nothing
            ' NurDienst neither reads nor writes the store, but the tile still enters the memory
            ' cache.
            If (Zugriff <> Zugriffsart.NurDienst AndAlso Speicher IsNot Nothing) Then Speicher.Schreib(Dienst.KachelKennung, Kachel, Zoom, AusDienst)
            LegeInArbeitsspeicher(Kennzeichen, AusDienst)
            Return AusDienst
        End Function

        ''' <summary>
        ''' Beantwortet, ob die Kachel ohne einen Abruf bereit steht. Wertet allein den Arbeitsspeicher
        ''' aus, da nur ein Eintrag dort ohne einen Zugriff auf die Platte oder das Netz zu haben ist.
        ''' </summary>
        Public Function IstSofortVerfuegbar(Dienst As WebTileProvider, Kachel As KachelPunkt, Zoom As Integer) As Boolean
            If (Dienst Is Nothing) Then Return False
            If Not (ArbeitsspeicherNutzen) Then Return False
            SyncLock (_Sperre)
                ' This only tests presence and does not move the key, so asking does not protect a
                ' tile from eviction.
                Return _Vorgehalten.ContainsKey(Kennzeichnen(Dienst.KachelKennung, Kachel, Zoom))
            End SyncLock
        End Function

        ''' <summary>
        ''' Ruft die Kachel unmittelbar vom Dienst ab und legt sie in den Speicher und den Arbeitsspeicher
        ''' ab. Sie wird ausgetauscht, wenn sie bereits vorliegt.
        ''' </summary>
        Public Function LadeKachelNeu(Dienst As WebTileProvider, Kachel As KachelPunkt, Zoom As Integer) As Boolean
            If (Dienst Is Nothing) Then Return False
            Dim Daten As Byte() = Dienst.HoleKachel(Kachel, Zoom)
            If (Daten Is Nothing OrElse Daten.Length = 0) Then Return False
            ' Writes to the store whatever Zugriff says.
            If (Speicher IsNot Nothing) Then Speicher.Schreib(Dienst.KachelKennung, Kachel, Zoom, Daten)
            LegeInArbeitsspeicher(Kennzeichnen(Dienst.KachelKennung, Kachel, Zoom), Daten)
            Return True
        End Function

        Public Sub LeereArbeitsspeicher()
            SyncLock (_Sperre)
                _Vorgehalten.Clear()
                _Reihenfolge.Clear()
            End SyncLock
        End Sub

        Private Shared Function Kennzeichnen(Dienst As Guid, Kachel As KachelPunkt, Zoom As Integer) As String
            ' Example: zoom 12 and tile (2200, 1343) give the 32 hex digits of the Guid followed
            ' by "|12|2200|1343". The invariant culture keeps the digits the same under every
            ' locale, and the separators keep zoom 1/x 23 apart from zoom 12/x 3.
            Return Dienst.ToString("N") & "|" & Zoom.ToString(CultureInfo.InvariantCulture) & "|" & Kachel.X.ToString(CultureInfo.InvariantCulture) & "|" & Kachel.Y.ToString(CultureInfo.InvariantCulture)
        End Function

        Private Function AusArbeitsspeicher(Schluessel As String) As Byte()
            SyncLock (_Sperre)
                Dim Daten As Byte() = Nothing
                If Not (_Vorgehalten.TryGetValue(Schluessel, Daten)) Then Return Nothing
                ' Moving the key to the end marks it as most recently used.
                _Reihenfolge.Remove(Schluessel)
                _Reihenfolge.AddLast(Schluessel)
                Return Daten
            End SyncLock
        End Function

        Private Sub LegeInArbeitsspeicher(Schluessel As String, Daten As Byte())
            ' Disabling this adds nothing new, but existing entries stay until
            ' LeereArbeitsspeicher.
            If Not (ArbeitsspeicherNutzen) Then Return
            SyncLock (_Sperre)
                ' Replacing an existing key leaves the count unchanged, so nothing is evicted.
                If (_Vorgehalten.ContainsKey(Schluessel)) Then
                    _Reihenfolge.Remove(Schluessel)
                Else
                    ' Evicts until the count is below 400, so after the add it is at most 400.
                    While (_Reihenfolge.Count >= Vorrat)
                        Dim AeltesterSchluessel As String = _Reihenfolge.First.Value
                        _Reihenfolge.RemoveFirst()
                        _Vorgehalten.Remove(AeltesterSchluessel)
                    End While
                End If
                ' The array is stored and later returned by reference, so changing returned bytes
                ' changes the cached tile.
                _Vorgehalten(Schluessel) = Daten
                _Reihenfolge.AddLast(Schluessel)
            End SyncLock
        End Sub
    End Class
End Namespace
