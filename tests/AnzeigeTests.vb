Imports System.IO
Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Projektion
Imports NORNERIO.Standard.WebTile.Provider
Imports NORNERIO.Standard.WebTile.Steuerung

''' <summary>
''' Die Karte zeigt Kacheln eines Ordners und Vollbilder.
''' </summary>
Public Class AnzeigeTests

    ''' <summary>
    ''' Ein Dienst eines Aufrufers, der ein ganzes Kartenbild liefert.
    ''' </summary>
    Private Class BildDienst
        Inherits WebTileProvider

        ''' <summary>
        ''' The initialiser runs once per instance, so every BildDienst carries its own id.
        ''' </summary>
        Public Overrides ReadOnly Property Kennung As Guid = Guid.NewGuid()
        Public Overrides ReadOnly Property Name As String = "Bilddienst"
        Public Overrides ReadOnly Property Projektion As Projektion.Projektion = MercatorProjektion.Instanz
        ''' <summary>
        ''' Public fields, so a test can make the service reject its images mid-run and count how
        ''' often the viewer asked for one. Abrufe is raised with Interlocked so overlapping calls
        ''' are still counted.
        ''' </summary>
        Public MeldetUnbrauchbar As Boolean = False
        Public Abrufe As Integer = 0

        Public Overrides ReadOnly Property LiefertVollbild As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' No tile address is needed. The green checks below show that the viewer takes this
        ''' service's picture from HoleVollbild.
        ''' </summary>
        Public Overrides Function KachelAnschrift(Kachel As KachelPunkt, Zoom As Integer) As String
            Return ""
        End Function

        Public Overrides Function HoleVollbild(EckeObenLinks As PunktLatLng, EckeUntenRechts As PunktLatLng,
                                               Breite As Integer, Hoehe As Integer, Zoom As Integer,
                                               ByRef Unbrauchbar As Boolean) As Image
            Threading.Interlocked.Increment(Abrufe)
            Unbrauchbar = MeldetUnbrauchbar
            ' A plain green image of exactly the requested size, returned undisposed to the
            ' caller.
            Dim Bild As New Bitmap(Breite, Hoehe)
            Using g As Graphics = Graphics.FromImage(Bild)
                g.Clear(Color.Green)
            End Using
            Return Bild
        End Function
    End Class

    <Fact>
    Public Sub ZeigtDieKachelnEinesOrdners()
        ' Creates the folder layout root/1/{x}/{y}.png with all four zoom-1 tiles red, so
        ' whichever of them lands under pixel (100, 100) gives red.
        Dim Wurzel As String = NeuerOrdner()
        For X = 0 To 1
            Directory.CreateDirectory(Path.Combine(Wurzel, "1", X.ToString()))
            For Y = 0 To 1
                File.WriteAllBytes(Path.Combine(Wurzel, "1", X.ToString(), Y & ".png"), Kachelbild(Color.Red))
            Next
        Next

        Using Karte As New WebTileViewer()
            Karte.Dienst = OertlicherKachelProvider.AusVerzeichnis(Wurzel)
            Karte.Position = New PunktLatLng(0, 0)
            Dim Fertig As Boolean = False
            ' The handler is attached before the form is shown so the end of loading cannot be
            ' missed.
            AddHandler Karte.LadenBeendet, Sub() Fertig = True
            Using Fenster = ZeigeIn(Karte)
                Karte.AlsBild().Dispose()
                Assert.True(WarteBis(Function() Fertig))
                Assert.True(Gleicht(Color.Red, FarbeAuf(Karte, 100, 100)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ZeigtDasVollbildUndOhneHintergrundDieEbenen()
        Using Karte As New WebTileViewer()
            Karte.Dienst = New BildDienst()
            Using Fenster = ZeigeIn(Karte)
                ' Das Bild kommt an, der Ladehinweis in der Mitte ist fort
                Assert.True(WarteBis(Function() Gleicht(Color.Green, FarbeAuf(Karte, 128, 128))))

                ' Ohne Hintergrund: nur die Ebenen, nach dem Laden auch kein Hinweis mehr
                Karte.Dienst = Kartendienste.OhneHintergrund
                ' The corners are pixels (10,10) to (90,90) turned into coordinates. Pixel (50,
                ' 50) therefore lies inside the blue area and the centre (128, 128) lies outside
                ' it.
                Dim Flaeche As New Vieleck({Karte.NachKoordinate(10, 10), Karte.NachKoordinate(90, 10),
                                            Karte.NachKoordinate(90, 90), Karte.NachKoordinate(10, 90)}) With {.Fuellfarbe = Color.Blue}
                Dim Ebene As New Kartenebene("Flächen")
                Ebene.Vielecke.Add(Flaeche)
                Karte.Ebenen.Add(Ebene)
                ' The centre must show only the control's background. This means neither the old
                ' green image nor a loading hint is left after switching to OhneHintergrund.
                Assert.True(WarteBis(Function() Gleicht(Karte.BackColor, FarbeAuf(Karte, 128, 128))))
                Assert.True(Gleicht(Color.Blue, FarbeAuf(Karte, 50, 50)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub EinUnbrauchbaresVollbildWirdVerworfen()
        Dim Dienst As New BildDienst()
        Using Karte As New WebTileViewer()
            Karte.Dienst = Dienst
            Using Fenster = ZeigeIn(Karte)
                Assert.True(WarteBis(Function() Gleicht(Color.Green, FarbeAuf(Karte, 128, 128))))
                Dim Verworfen As Integer = 0
                ' Attached only after the first image has arrived, so only the later rejection is
                ' counted.
                AddHandler Karte.VollbildUnbrauchbar, Sub() Verworfen += 1

                ' Der Dienst erklärt das Bild für unbrauchbar: das alte verschwindet
                Dienst.MeldetUnbrauchbar = True
                ' Moving the view by 0.1° of longitude makes the viewer ask for a new full image,
                ' which now comes back marked unusable.
                Karte.Position = New PunktLatLng(Karte.Position.Lat, Karte.Position.Lng + 0.1)
                Assert.True(WarteBis(Function() Verworfen = 1 AndAlso Gleicht(Karte.BackColor, FarbeAuf(Karte, 128, 128))))
                ' und derselbe Ausschnitt wird nicht wieder angefordert
                Dim Abrufe As Integer = Dienst.Abrufe
                ' A condition that is never true turns WarteBis into a 500 ms pump of UI messages,
                ' giving the viewer time to ask again if it would.
                WarteBis(Function() False, 500)
                Assert.Equal(Abrufe, Dienst.Abrufe)
                Assert.Equal(1, Verworfen)
            End Using
        End Using
    End Sub

End Class
