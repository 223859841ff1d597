' Abstract base for tile sources. Subclasses supply identity, name, projection and the address of
' a tile. The base fetches tile bytes through KachelAbruf.Hole, passing Verweis and Zugang, after
' flipping the row for bottom-origin grids. Zoom range, validity area and whole-image retrieval
' have overridable defaults.
Imports System.Drawing
Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Projektion
Imports NORNERIO.Standard.WebTile.Kacheln

Namespace Provider

    Public MustInherit Class WebTileProvider

        Public MustOverride ReadOnly Property Kennung As Guid
        Public MustOverride ReadOnly Property Name As String
        Public MustOverride ReadOnly Property Projektion As Projektion.Projektion

        Public MustOverride Function KachelAnschrift(ByVal Kachel As KachelPunkt, ByVal Zoom As Integer) As String

        Protected Sub New()
            Copyright = ""
        End Sub

        ''' <summary>
        ''' Defaults to Kennung; Nummer is derived from this value.
        ''' </summary>
        Public Overridable ReadOnly Property KachelKennung As Guid
            Get
                Return Kennung
            End Get
        End Property

        Public Overridable ReadOnly Property LiefertVollbild As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property MinZoom As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overridable ReadOnly Property MaxZoom As Integer
            Get
                Return 18
            End Get
        End Property

        ''' <summary>
        ''' When True, HoleKachel flips the row index before the address is built.
        ''' </summary>
        Public Overridable ReadOnly Property YAchseVonUnten As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property Verweis As String
            Get
                Return ""
            End Get
        End Property

        Public Property Copyright As String

        ''' <summary>
        ''' Defaults to the projection's own valid area.
        ''' </summary>
        Public Overridable ReadOnly Property Gueltig As RechteckLatLng
            Get
                Return Projektion.Gueltig
            End Get
        End Property

        Public Property Zugang As Zugangsdaten

        Public ReadOnly Property Nummer() As Integer
            Get
                Return DienstNummer.Fuer(KachelKennung)
            End Get
        End Property

        ''' <summary>
        ''' Example of the flip: with 8 rows at this zoom, row 0 becomes 7 and row 7 becomes 0. The
        ''' message and rejection outputs of KachelAbruf.Hole are discarded, and only the bytes are
        ''' returned.
        ''' </summary>
        Public Overridable Function HoleKachel(ByVal Kachel As KachelPunkt, ByVal Zoom As Integer) As Byte()
            Dim KachelRichtig As KachelPunkt = Kachel
            If YAchseVonUnten Then
                Dim Raster As KachelGroesse = Projektion.KachelRaster(Zoom)
                KachelRichtig = New KachelPunkt(Kachel.X, Raster.Hoehe - 1 - Kachel.Y)
            End If
            Dim Meldung As String = ""
            Dim Abgewiesen As Boolean = False
            Return KachelAbruf.Hole(KachelAnschrift(KachelRichtig, Zoom), Verweis, Zugang, Meldung, Abgewiesen)
        End Function

        Public Overridable ReadOnly Property Untergrund As WebTileProvider
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Default for providers without whole-image retrieval: clears Unbrauchbar and returns
        ''' Nothing.
        ''' </summary>
        Public Overridable Function HoleVollbild(ByVal EckeObenLinks As PunktLatLng, ByVal EckeUntenRechts As PunktLatLng,
                ByVal Breite As Integer, ByVal Hoehe As Integer, ByVal Zoom As Integer,
                ByRef Unbrauchbar As Boolean) As Image
            Unbrauchbar = False
            Return Nothing
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

End Namespace
