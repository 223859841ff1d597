Imports NORNERIO.Standard.WebTile.Projektion
Imports NORNERIO.Standard.WebTile.Provider
Imports NORNERIO.Standard.WebTile.Steuerung

''' <summary>
''' Zeigt die Karte in einem Formular. Die Kachelquelle kommt von der Befehlszeile: ein
''' Kachelordner, eine .mbtiles-Datei oder eine Anschriftenvorlage mit {z}, {x} und {y};
''' ohne Angabe OpenStreetMap.de.
''' </summary>
Public Class Beispiel

    Public Shared Sub Main(Argumente As String())
        Dim Quelle As String = If(Argumente.Length > 0, Argumente(0), "")
        Dim Dienst As WebTileProvider = Kartendienste.OpenStreetMapDe
        If IO.Directory.Exists(Quelle) Then
            Dienst = OertlicherKachelProvider.AusVerzeichnis(Quelle)
        ElseIf IO.File.Exists(Quelle) Then
            Dienst = OertlicherKachelProvider.AusDatei(Quelle)
        ElseIf Quelle <> "" Then
            Dienst = New UrlKachelProvider(Guid.NewGuid(), Quelle, MercatorProjektion.Instanz, Quelle, 0, 19)
        End If

        Dim Karte As New WebTileViewer With {.Dock = DockStyle.Fill}
        If Dienst IsNot Nothing Then Karte.Dienst = Dienst
        Dim Fenster As New Form With {.Text = Karte.Dienst.Name, .ClientSize = New Size(800, 600)}
        Fenster.Controls.Add(Karte)
        Application.Run(Fenster)
    End Sub

End Class
