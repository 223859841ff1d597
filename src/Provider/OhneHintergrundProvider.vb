Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Projektion

Namespace Provider

    ''' <summary>
    ''' Provider without a background. It has no tile addresses, HoleKachel always returns Nothing,
    ''' and it reports LiefertVollbild as True.
    ''' </summary>
    Public NotInheritable Class OhneHintergrundProvider
        Inherits WebTileProvider

        Private ReadOnly _Kennung As Guid
        Private ReadOnly _Name As String
        Private ReadOnly _Projektion As Projektion.Projektion

        ''' <summary>
        ''' Stores the three arguments unchanged, without any checks, so these properties return
        ''' exactly what the caller passed in.
        ''' </summary>
        Public Sub New(ByVal Kennung As Guid, ByVal Name As String, ByVal Projektion As Projektion.Projektion)
            _Kennung = Kennung
            _Name = Name
            _Projektion = Projektion
        End Sub

        ''' <summary>
        ''' Kennung, Name and Projektion are fixed at construction and cannot change over the
        ''' object's lifetime.
        ''' </summary>
        Public Overrides ReadOnly Property Kennung As Guid
            Get
                Return _Kennung
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Projektion As Projektion.Projektion
            Get
                Return _Projektion
            End Get
        End Property

        ''' <summary>
        ''' The getter reads no state, so every caller sees the same value for every tile and zoom.
        ''' </summary>
        Public Overrides ReadOnly Property LiefertVollbild As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Both arguments are ignored, so the empty address comes back for any tile at any zoom,
        ''' including zooms outside MinZoom to MaxZoom.
        ''' </summary>
        Public Overrides Function KachelAnschrift(ByVal Kachel As KachelPunkt, ByVal Zoom As Integer) As String
            Return ""
        End Function

        ''' <summary>
        ''' No bytes are fetched or built here; callers must handle Nothing and will not receive an
        ''' empty array.
        ''' </summary>
        Public Overrides Function HoleKachel(ByVal Kachel As KachelPunkt, ByVal Zoom As Integer) As Byte()
            Return Nothing
        End Function

        ''' <summary>
        ''' Level 0 is the lower end of the accepted zoom range, and MaxZoom is the upper end.
        ''' </summary>
        Public Overrides ReadOnly Property MinZoom As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Accepts zoom levels 0 to 22, which is wider than the base default of 18.
        ''' </summary>
        Public Overrides ReadOnly Property MaxZoom As Integer
            Get
                Return 22
            End Get
        End Property

    End Class

End Namespace
