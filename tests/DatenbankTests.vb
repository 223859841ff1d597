Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Kacheln

''' <summary>
''' Der SQL-Kachelspeicher auf SQLite, PostgreSQL und Oracle (Stand-in), mit dem Kachelverwalter davor.
''' </summary>
Public Class DatenbankTests

    ''' <summary>
    ''' Verbindung zum PostgreSQL-Server der Tests, wie .ci/run ihn einrichtet.
    ''' </summary>
    Friend Shared ReadOnly Property PostgreSqlVerbindung As String
        Get
            ' The environment variable overrides the default local server.
            Return If(Environment.GetEnvironmentVariable("WEBTILE_POSTGRESQL"),
                      "Host=127.0.0.1;Port=5432;Username=postgres;Password=postgres;Database=webtile_test")
        End Get
    End Property

    <Fact>
    Public Sub SqliteSpeichertKacheln()
        PruefeSpeicher(DatenbankSpeicher.FuerOrdner(NeuerOrdner()))
    End Sub

    <Fact>
    Public Sub PostgreSqlSpeichertKacheln()
        PruefeSpeicher(DatenbankSpeicher.FuerPostgreSql(PostgreSqlVerbindung))
    End Sub

    <Fact>
    Public Sub OracleSpeichertKacheln()
        Dim Verbindung As String = "Data Source=" & IO.Path.Combine(NeuerOrdner(), "kacheln.db") & ";User Id=kacheln;Password=kacheln"
        Dim Speicher = DatenbankSpeicher.FuerOracle(Verbindung)
        Assert.Same(SqlDialekt.Oracle, Speicher.Dialekt)
        PruefeSpeicher(Speicher)

        ' Ein neuer Speicher auf derselben Datei findet die Tabelle über USER_TABLES wieder
        Using Wieder = DatenbankSpeicher.FuerOracle(Verbindung)
            Dim Dienst As Guid = Guid.NewGuid()
            Assert.True(Wieder.Schreib(Dienst, New KachelPunkt(1, 2), 3, {5}), Wieder.LetzterFehler)
            ' The assertion after Dispose expects Lies to still return the tile from the disposed
            ' store.
            Wieder.Dispose()
            Assert.Equal(New Byte() {5}, Wieder.Lies(Dienst, New KachelPunkt(1, 2), 3))
        End Using
    End Sub

    Private Shared Sub PruefeSpeicher(Speicher As DatenbankSpeicher)
        Assert.NotNull(Speicher)
        Using Speicher
            ' Clears rows left by earlier runs, since a PostgreSQL database outlives the test, so
            ' the counts below start from zero.
            Speicher.Leere()
            Dim A As Guid = Guid.NewGuid(), B As Guid = Guid.NewGuid()
            Dim Kachel As New KachelPunkt(3, 5)

            Assert.True(Speicher.Schreib(A, Kachel, 4, {1, 2, 3}), Speicher.LetzterFehler)
            ' A second write under the same service, tile and zoom replaces the first, leaving one
            ' row.
            Assert.True(Speicher.Schreib(A, Kachel, 4, {7, 8}), Speicher.LetzterFehler)
            Assert.Equal(New Byte() {7, 8}, Speicher.Lies(A, Kachel, 4))
            Assert.True(Speicher.Schreib(B, Kachel, 4, {9}))

            ' Leere with a service removes only that service's rows and returns their count: 1,
            ' since the overwrite left one row.
            Assert.Equal(1, Speicher.Leere(A))
            Assert.Null(Speicher.Lies(A, Kachel, 4))
            Assert.Equal(New Byte() {9}, Speicher.Lies(B, Kachel, 4))
            Assert.True(Speicher.Schreib(A, Kachel, 4, {1}))
            ' Counts 2: B's tile and A's rewritten one.
            Assert.Equal(2, Speicher.Leere())
            Assert.Null(Speicher.Lies(B, Kachel, 4))

            ' Der Verwalter legt die Kachel des Dienstes ab und holt sie nach dem Leeren des
            ' Arbeitsspeichers aus dem Speicher
            Dim Dienst As New ZaehlDienst()
            ' The key matches ZaehlDienst.KachelAnschrift for zoom 4 and tile (3, 5).
            Dienst.Kacheln("4/3/5") = {4, 4}
            Dim Verwalter As New Kachelverwalter(Speicher)
            Assert.Equal(New Byte() {4, 4}, Verwalter.HoleKachel(Dienst, Kachel, 4))
            Verwalter.LeereArbeitsspeicher()
            Assert.Equal(New Byte() {4, 4}, Verwalter.HoleKachel(Dienst, Kachel, 4))
            ' A single service call shows the second fetch, after the memory cache was emptied,
            ' was answered from the store.
            Assert.Equal(1, Dienst.Aufrufe)
        End Using
    End Sub

End Class
