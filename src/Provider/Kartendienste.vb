Imports NORNERIO.Standard.WebTile.Projektion

Namespace Provider

  ''' <summary>
  ''' Verzeichnis samtiger WebTile-Anbieter.
  ''' </summary>
  Public NotInheritable Class Kartendienste

    ''' <summary>
    ''' Shared attribution text, used by both Maps34uOsm and Maps34uDtk, so the two always show the
    ''' same notice.
    ''' </summary>
    Const cVermerk34u = "© OpenMapTiles, OpenStreetMap, ASTER, SRTM, EU-DEM, 34u GmbH"

    ''' <summary>
    ''' The private constructor allows no instances; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reading Alle also triggers creation of each of the five listed providers, because the
    ''' initializer reads their properties.
    ''' </summary>
    Public Shared ReadOnly Property Alle As List(Of WebTileProvider)
      Get
        ' The list is built once, on the first read, and later reads return that same list, so
        ' changes made to it by callers persist.
        If _Alle Is Nothing Then _Alle = New List(Of WebTileProvider) From {OpenStreetMapDe, OpenTopoMap, Maps34uOsm, Maps34uDtk, BkgTopPlusOpen}
        Return _Alle
      End Get
    End Property
    ''' <summary>
    ''' Stays Nothing until Alle is first read.
    ''' </summary>
    Private Shared _Alle As List(Of WebTileProvider)

    ''' <summary>
    ''' A linear search over Alle that returns the first provider with an equal Kennung, or Nothing
    ''' if none matches.
    ''' </summary>
    Public Shared Function Finde(Kennung As Guid) As WebTileProvider
      For Each Kartendienst In Alle
        If Kartendienst.Kennung = Kennung Then Return Kartendienst
      Next
      Return Nothing
    End Function
    Public Shared Function Finde(Kennung As String) As WebTileProvider
      Dim K As Guid
      ' A string that does not parse as a Guid returns Nothing instead of throwing.
      If Not Guid.TryParse(Kennung, K) Then Return Nothing
      Return Finde(K)
    End Function

    Public Shared ReadOnly Property OpenStreetMapDe As WebTileProvider
      Get
        If _OpenStreetMapDe Is Nothing Then
          _OpenStreetMapDe = New UrlKachelProvider(
            New Guid("c2f3a861-7d54-4b98-a120-5e9c73d1f847"),
            "OpenStreetMap.de",
            MercatorProjektion.Instanz,
            "https://{s}.tile.openstreetmap.de/tiles/osmde/{z}/{x}/{y}.png",
            0,
            19,
            "abc",
            False, "")
          _OpenStreetMapDe.Copyright = "© OpenStreetMap-Mitwirkende"
        End If
        Return _OpenStreetMapDe
      End Get
    End Property
    Private Shared _OpenStreetMapDe As WebTileProvider

    Public Shared ReadOnly Property OpenTopoMap As WebTileProvider
      Get
        If _OpenTopoMap Is Nothing Then
          ' Mercator, aber Zoomstufe 17 anstatt 18 oder 19, weil sonst zuviel Last auf dem Dienst
          _OpenTopoMap = New UrlKachelProvider(
            New Guid("62891052-4eca-4d41-af07-19041c110956"),
            "OpenTopoMap",
            MercatorProjektion.Instanz,
            "https://{s}.tile.opentopomap.org/{z}/{x}/{y}.png",
            0, 17,
            "abc",
            False, "")
          _OpenTopoMap.Copyright = "© OpenTopoMap (CC-BY-SA), Daten © OpenStreetMap-Mitwirkende"
        End If
        Return _OpenTopoMap
      End Get
    End Property
    Private Shared _OpenTopoMap As WebTileProvider

    Public Shared ReadOnly Property Maps34uOsm As WebTileProvider
      Get
        If _Maps34uOsm Is Nothing Then
          _Maps34uOsm = New UrlKachelProvider(
            New Guid("3530a55d-3b96-442d-ade5-6a569da2c871"),
            "maps.MultiBaseCS.de (OSM)",
            MercatorProjektion.Instanz,
            "https://{s}.maps.multibasecs.de/styles/osm/{z}/{x}/{y}.png",
            0,
            19,
            "abc",
            False, "")
          _Maps34uOsm.Copyright = cVermerk34u
        End If
        Return _Maps34uOsm
      End Get
    End Property
    Private Shared _Maps34uOsm As WebTileProvider

    Public Shared ReadOnly Property Maps34uDtk As WebTileProvider
      Get
        If _Maps34uDtk Is Nothing Then
          _Maps34uDtk = New UrlKachelProvider(
            New Guid("aebe4271-4a79-4826-b451-adf412834f9d"),
            "maps.MultiBaseCS.de (OpenDTK)",
            MercatorProjektion.Instanz,
            "https://{s}.maps.multibasecs.de/styles/opendtk/{z}/{x}/{y}.png",
            0,
            19,
            "abc",
            False, "")
          _Maps34uDtk.Copyright = cVermerk34u
        End If
        Return _Maps34uDtk
      End Get
    End Property
    Private Shared _Maps34uDtk As WebTileProvider

    Public Shared ReadOnly Property BkgTopPlusOpen As WebTileProvider
      Get
        If _BkgTopPlusOpen Is Nothing Then
          ' Unlike the other providers, this one uses the fixed grid
          ' FesteKachelraster.BkgTopPlusOpen instead of Mercator. Its template orders the
          ' placeholders {z}/{y}/{x}, has no {s} placeholder, and is given an empty string where
          ' the others pass "abc".
          _BkgTopPlusOpen = New UrlKachelProvider(
            New Guid("b46e07d5-f400-4c24-a303-2cf8e2ee573d"),
            "WMTS: BKG (TopPlusOpen)",
            FesteKachelraster.BkgTopPlusOpen,
            "https://sgx.geodatenzentrum.de/wmts_topplus_web_open/tile/1.0.0/web/default/WEBMERCATOR/{z}/{y}/{x}.png",
            0,
            18,
            "",
            False, "")
          _BkgTopPlusOpen.Copyright = "© Bundesamt für Kartographie und Geodäsie"
        End If
        Return _BkgTopPlusOpen
      End Get
    End Property
    Private Shared _BkgTopPlusOpen As WebTileProvider

    Public Shared ReadOnly Property OhneHintergrund As WebTileProvider
      Get
        ' A different provider class, without URL or zoom arguments, and it is not included in
        ' Alle.
        If _OhneHintergrund Is Nothing Then _OhneHintergrund = New OhneHintergrundProvider(
          New Guid("0f5c1a92-6d3b-4e77-9c48-2b8a5e6f13d0"),
          "Kein Hintergrund",
          MercatorProjektion.Instanz)
        Return _OhneHintergrund
      End Get
    End Property
    Private Shared _OhneHintergrund As WebTileProvider

  End Class

End Namespace
