Imports System.Data.Common
Imports System.Data.SQLite
Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Kacheln

''' <summary>
''' Der Kachelverwalter mit seinen Zugriffsarten und die Fehlerwege des SQL-Speichers.
''' </summary>
Public Class KachelspeicherTests

    ''' <summary>
    ''' Ein Speicher der Tests im Arbeitsspeicher, der seine Zugriffe zählt.
    ''' </summary>
    Private Class Ablage
        Implements IKachelSpeicher

        ''' <summary>
        ''' Keys have the form "zoom/x/y" and leave out the service GUID, so all services share one
        ''' key space in this test store.
        ''' </summary>
        Public ReadOnly Inhalt As New Dictionary(Of String, Byte())
        ''' <summary>
        ''' The test reads these counters to tell which path the manager took: store read, service
        ''' call, or store write.
        ''' </summary>
        Public Gelesen, Geschrieben As Integer

        ''' <summary>
        ''' Every call counts as a read, hits and misses alike; for a missing key TryGetValue leaves
        ''' Daten as Nothing, so a miss returns Nothing.
        ''' </summary>
        Public Function Lies(Dienst As Guid, Kachel As KachelPunkt, Zoom As Integer) As Byte() Implements IKachelSpeicher.Lies
            Gelesen += 1
            Dim Daten As Byte() = Nothing
            Inhalt.TryGetValue(Zoom & "/" & Kachel.X & "/" & Kachel.Y, Daten)
            Return Daten
        End Function

        ''' <summary>
        ''' Overwrites any earlier entry under the same key, counts the write and reports success
        ''' every time.
        ''' </summary>
        Public Function Schreib(Dienst As Guid, Kachel As KachelPunkt, Zoom As Integer, Daten As Byte()) As Boolean Implements IKachelSpeicher.Schreib
            Geschrieben += 1
            Inhalt(Zoom & "/" & Kachel.X & "/" & Kachel.Y) = Daten
            Return True
        End Function

        ''' <summary>
        ''' Removes nothing and reports zero entries removed.
        ''' </summary>
        Public Function Leere(Optional Dienst As Guid = Nothing) As Integer Implements IKachelSpeicher.Leere
            Return 0
        End Function
    End Class

    <Fact>
    Public Sub ZugriffsartenDesVerwalters()
        Dim Kachel As New KachelPunkt(1, 2)
        Dim Speicher As New Ablage()
        Dim Dienst As New ZaehlDienst()
        ' Key "3/1/2" is the service's answer for zoom 3, column 1, row 2, which is the tile
        ' fetched below.
        Dienst.Kacheln("3/1/2") = {1}
        ' Zugriff is not set, so the first block runs with the manager's default access mode.
        Dim Verwalter As New Kachelverwalter(Speicher)

        ' SpeicherUndDienst: erst der Speicher, dann der Dienst, dessen Antwort abgelegt wird
        Assert.False(Verwalter.IstSofortVerfuegbar(Dienst, Kachel, 3))
        ' The first fetch reads the store and misses, asks the service once, then writes the
        ' answer back, so each of the three counters is 1.
        Assert.Equal(New Byte() {1}, Verwalter.HoleKachel(Dienst, Kachel, 3))
        Assert.Equal({1, 1, 1}, {Speicher.Gelesen, Dienst.Aufrufe, Speicher.Geschrieben})
        ' After that fetch the tile sits in the manager's working memory, so it counts as
        ' immediately available.
        Assert.True(Verwalter.IstSofortVerfuegbar(Dienst, Kachel, 3))
        ' This tile is placed straight into the store, so the fetch must be served from there
        ' without asking the service.
        Speicher.Inhalt("3/5/5") = {5}
        Assert.Equal(New Byte() {5}, Verwalter.HoleKachel(Dienst, New KachelPunkt(5, 5), 3))
        Assert.Equal(1, Dienst.Aufrufe)
        ' Nur der Speicher im Blick: IstSofortVerfuegbar fragt ihn nicht
        Assert.False(Verwalter.IstSofortVerfuegbar(Dienst, New KachelPunkt(6, 6), 3))
        ' The count rises from 1 to 2 only because of the fetch of (5,5); the availability query
        ' for (6,6) did not read the store.
        Assert.Equal(2, Speicher.Gelesen)

        ' NurDienst rührt den Speicher nicht an
        Verwalter.LeereArbeitsspeicher()
        Verwalter.Zugriff = Zugriffsart.NurDienst
        Assert.Equal(New Byte() {1}, Verwalter.HoleKachel(Dienst, Kachel, 3))
        ' The service count rises to 2, while the store read and write counts stay at 2 and 1.
        Assert.Equal({2, 2, 1}, {Speicher.Gelesen, Dienst.Aufrufe, Speicher.Geschrieben})

        ' NurSpeicher fragt den Dienst nie
        Verwalter.LeereArbeitsspeicher()
        Verwalter.Zugriff = Zugriffsart.NurSpeicher
        ' (7,7) is neither in the store nor asked of the service, so the result is Nothing.
        Assert.Null(Verwalter.HoleKachel(Dienst, New KachelPunkt(7, 7), 3))
        Assert.Equal(2, Dienst.Aufrufe)

        ' LadeKachelNeu ersetzt die Kachel
        Dienst.Kacheln("3/1/2") = {9}
        ' Zugriff is still NurSpeicher here, yet {9} exists only in the service, so reloading
        ' fetches from the service and writes the result into the store.
        Assert.True(Verwalter.LadeKachelNeu(Dienst, Kachel, 3))
        Assert.Equal(New Byte() {9}, Verwalter.HoleKachel(Dienst, Kachel, 3))
        Assert.Equal(New Byte() {9}, Speicher.Inhalt("3/1/2"))

        ' Ohne Arbeitsspeicher kommt nichts hinzu
        Dim Ohne As New Kachelverwalter() With {.ArbeitsspeicherNutzen = False}
        Assert.Equal(New Byte() {9}, Ohne.HoleKachel(Dienst, Kachel, 3))
        Ohne.ArbeitsspeicherNutzen = True
        ' Nothing was kept while the working memory was off, so switching it on afterwards finds
        ' no tile.
        Assert.False(Ohne.IstSofortVerfuegbar(Dienst, Kachel, 3))
    End Sub

    <Fact>
    Public Sub ArbeitsspeicherBehaeltDie400Juengsten()
        ' No store is passed, so the working memory is the only cache and each first fetch of a
        ' tile costs one service call.
        Dim Dienst As New ZaehlDienst() With {.Ersatz = {1}}
        Dim Verwalter As New Kachelverwalter()
        ' Columns 0 to 399 are 400 distinct tiles, which fill the working memory exactly.
        For X = 0 To 399
            Verwalter.HoleKachel(Dienst, New KachelPunkt(X, 0), 10)
        Next
        ' Die erste Kachel wird benutzt und bleibt, die zweite fällt heraus
        Verwalter.HoleKachel(Dienst, New KachelPunkt(0, 0), 10)
        ' The fetch of (0,0) above was a hit that made it the most recently used tile, so this
        ' 401st distinct tile pushes out (1,0), now the oldest.
        Verwalter.HoleKachel(Dienst, New KachelPunkt(400, 0), 10)
        Assert.True(Verwalter.IstSofortVerfuegbar(Dienst, New KachelPunkt(0, 0), 10))
        Assert.False(Verwalter.IstSofortVerfuegbar(Dienst, New KachelPunkt(1, 0), 10))
        Assert.True(Verwalter.IstSofortVerfuegbar(Dienst, New KachelPunkt(2, 0), 10))
        ' 400 first fetches plus (400,0) make 401 calls; fetching (0,0) again cost none.
        Assert.Equal(401, Dienst.Aufrufe)
    End Sub

    <Fact>
    Public Sub DatenbankSpeicherOhneVerbindung()
        Dim Versuche As Integer = 0
        ' Each time the factory is called it counts one connection attempt; the file sits in a
        ' subfolder that does not exist and FailIfMissing=True, so opening fails.
        Dim Speicher As New DatenbankSpeicher(
            Function() As DbConnection
                Versuche += 1
                Return New SQLiteConnection("Data Source=" & IO.Path.Combine(NeuerOrdner(), "fehlt", "x.db") & ";FailIfMissing=True")
            End Function, SqlDialekt.Sqlite)
        Dim Kachel As New KachelPunkt(1, 1)
        ' A failed read yields Nothing and leaves a non-empty error text.
        Assert.Null(Speicher.Lies(Guid.NewGuid(), Kachel, 1))
        Assert.NotEqual("", Speicher.LetzterFehler)
        Assert.False(Speicher.Schreib(Guid.NewGuid(), Kachel, 1, {1}))
        Assert.Equal(0, Speicher.Leere())
        ' Three operations led to three factory calls, so each operation asks for a fresh
        ' connection instead of keeping one.
        Assert.Equal(3, Versuche)

        ' Leere Daten werden abgewiesen
        Using Sqlite = DatenbankSpeicher.FuerOrdner(NeuerOrdner())
            ' Both an empty array and Nothing are refused before anything is written.
            Assert.False(Sqlite.Schreib(Guid.NewGuid(), Kachel, 1, {}))
            Assert.False(Sqlite.Schreib(Guid.NewGuid(), Kachel, 1, Nothing))
        End Using

        ' Leere Angaben liefern keinen Speicher
        Assert.Null(DatenbankSpeicher.FuerOrdner(" "))
        Assert.Null(DatenbankSpeicher.FuerSqlServer(""))
        Assert.Null(DatenbankSpeicher.FuerPostgreSql(Nothing))
        Assert.Null(DatenbankSpeicher.FuerOracle(""))
    End Sub

End Class
