Imports System.Data.SQLite
Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Provider

''' <summary>
''' Kacheln aus einer MBTiles-Datei.
''' </summary>
Public Class MbtilesTests

    ''' <summary>
    ''' Legt eine MBTiles-Datei mit den Metadaten und Kacheln (Zoom, Spalte, TMS-Zeile, Daten) an.
    ''' </summary>
    Friend Shared Function NeueDatei(Metadaten As Dictionary(Of String, String), ParamArray Kacheln As Object()()) As String
        ' Each call creates a new folder, so the file never clashes with one from another test.
        Dim Datei As String = IO.Path.Combine(NeuerOrdner(), "karte.mbtiles")
        Using Verbindung As New SQLiteConnection("Data Source=" & Datei)
            Verbindung.Open()
            Using Befehl = Verbindung.CreateCommand()
                ' Only the two tables needed for reading are created, without indexes.
                Befehl.CommandText = "CREATE TABLE metadata (name TEXT, value TEXT); " &
                                     "CREATE TABLE tiles (zoom_level INTEGER, tile_column INTEGER, tile_row INTEGER, tile_data BLOB)"
                Befehl.ExecuteNonQuery()
            End Using
            For Each Eintrag In Metadaten
                Using Befehl = Verbindung.CreateCommand()
                    Befehl.CommandText = "INSERT INTO metadata VALUES (@n, @v)"
                    Befehl.Parameters.AddWithValue("@n", Eintrag.Key)
                    Befehl.Parameters.AddWithValue("@v", Eintrag.Value)
                    Befehl.ExecuteNonQuery()
                End Using
            Next
            ' Each entry is an array of zoom, column, TMS row and data, in that order, matching
            ' the column order of the insert.
            For Each Kachel In Kacheln
                Using Befehl = Verbindung.CreateCommand()
                    Befehl.CommandText = "INSERT INTO tiles VALUES (@z, @x, @y, @d)"
                    Befehl.Parameters.AddWithValue("@z", Kachel(0))
                    Befehl.Parameters.AddWithValue("@x", Kachel(1))
                    Befehl.Parameters.AddWithValue("@y", Kachel(2))
                    Befehl.Parameters.AddWithValue("@d", Kachel(3))
                    Befehl.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return Datei
    End Function

    <Fact>
    Public Sub LiestEineMbtilesDatei()
        ' The only tile lies on level 2 in column 1 at TMS row 2.
        Dim Datei As String = NeueDatei(New Dictionary(Of String, String) From {
                {"name", "Testkarte"}, {"attribution", "© Test"}, {"minzoom", "1"}, {"maxzoom", "3"},
                {"bounds", "5.5,47.25,15.5,55.0"}, {"format", "png"}},
            New Object() {2, 1, 2, New Byte() {1, 2, 3}})

        Using Dienst = OertlicherKachelProvider.AusDatei(Datei)
            Assert.Equal("Testkarte", Dienst.Name)
            Assert.Equal("© Test", Dienst.Copyright)
            Assert.Equal(1, Dienst.MinZoom)
            Assert.Equal(3, Dienst.MaxZoom)
            ' The bounds list west, south, east, north, while AusKanten takes west, north, east,
            ' south.
            Assert.Equal(RechteckLatLng.AusKanten(5.5, 55.0, 15.5, 47.25), Dienst.Gueltig)
            ' TMS-Zeile 2 auf Stufe 2 ist von oben gezählt die Zeile 1
            Assert.Equal(New Byte() {1, 2, 3}, Dienst.HoleKachel(New KachelPunkt(1, 1), 2))
            ' Row 2 counted from the top would be TMS row 1, which the file does not contain.
            Assert.Null(Dienst.HoleKachel(New KachelPunkt(1, 2), 2))
        End Using

        ' Vektorkacheln werden abgewiesen
        Assert.Null(OertlicherKachelProvider.AusDatei(NeueDatei(New Dictionary(Of String, String) From {{"format", "pbf"}},
                                                                 New Object() {0, 0, 0, New Byte() {1}})))
    End Sub

End Class
