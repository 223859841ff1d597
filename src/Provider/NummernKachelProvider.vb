' Serves tiles whose addresses come from composite format patterns, with {0} as zoom, {1} as row
' and {2} as column. For WMTS projections the zoom is capped at the highest raster level. An
' optional second pattern names an overlay tile. When the overlay is present, it is drawn over the
' base tile and the pair is re-encoded as PNG. Rows are flipped for bottom-origin grids before
' addresses are built.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Kacheln
Imports NORNERIO.Standard.WebTile.Projektion

Namespace Provider

    Public NotInheritable Class NummernKachelProvider
        Inherits WebTileProvider

        Private ReadOnly _Kennung As Guid
        Private ReadOnly _Name As String
        Private ReadOnly _Projektion As Projektion.Projektion
        Private ReadOnly _Muster As String
        Private ReadOnly _MusterOberhalb As String
        Private ReadOnly _MinZoom As Integer
        Private ReadOnly _MaxZoom As Integer
        Private ReadOnly _YAchseVonUnten As Boolean

        Public Sub New(ByVal Kennung As Guid, ByVal Name As String, ByVal Projektion As Projektion.Projektion,
                       ByVal Muster As String, ByVal MinZoom As Integer, ByVal MaxZoom As Integer,
                       Optional ByVal MusterOberhalb As String = "", Optional ByVal YAchseVonUnten As Boolean = False,
                       Optional ByVal Copyright As String = "")
            _Kennung = Kennung
            _Name = Name
            _Projektion = Projektion
            _Muster = If(Muster, "")
            _MusterOberhalb = If(MusterOberhalb, "")
            _MinZoom = MinZoom
            _MaxZoom = MaxZoom
            _YAchseVonUnten = YAchseVonUnten
            MyBase.Copyright = If(Copyright, "")
        End Sub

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

        Public Overrides ReadOnly Property MinZoom As Integer
            Get
                Return _MinZoom
            End Get
        End Property

        Public Overrides ReadOnly Property MaxZoom As Integer
            Get
                Return _MaxZoom
            End Get
        End Property

        Public Overrides ReadOnly Property YAchseVonUnten As Boolean
            Get
                Return _YAchseVonUnten
            End Get
        End Property

        Public ReadOnly Property Muster As String
            Get
                Return _Muster
            End Get
        End Property

        Public ReadOnly Property MusterOberhalb As String
            Get
                Return _MusterOberhalb
            End Get
        End Property

        ''' <summary>
        ''' A pattern that holds only whitespace counts as no overlay.
        ''' </summary>
        Public ReadOnly Property HatKachelOberhalb As Boolean
            Get
                Return _MusterOberhalb.Trim() <> ""
            End Get
        End Property

        ''' <summary>
        ''' Also called by the base HoleKachel, which has already flipped the row when
        ''' YAchseVonUnten is set.
        ''' </summary>
        Public Overrides Function KachelAnschrift(ByVal Kachel As KachelPunkt, ByVal Zoom As Integer) As String
            Return Zusammensetzen(_Muster, Kachel, GefuehrteStufe(Zoom))
        End Function

        Public Function KachelAnschriftOberhalb(ByVal Kachel As KachelPunkt, ByVal Zoom As Integer) As String
            Return Zusammensetzen(_MusterOberhalb, Kachel, GefuehrteStufe(Zoom))
        End Function

        ''' <summary>
        ''' Fetches the base tile through the base class, then the overlay, and merges them. A
        ''' failing overlay never costs the base tile.
        ''' </summary>
        Public Overrides Function HoleKachel(ByVal Kachel As KachelPunkt, ByVal Zoom As Integer) As Byte()
            Dim Basis As Byte() = MyBase.HoleKachel(Kachel, Zoom)
            ' Without a base tile the result is Nothing, even when an overlay exists.
            If Basis Is Nothing OrElse Basis.Length = 0 Then Return Nothing
            If Not HatKachelOberhalb Then Return Basis
            Dim KachelOben As KachelPunkt = Kachel
            ' The overlay address bypasses the base HoleKachel, so the same row flip is repeated
            ' here. Example: with 8 rows, row 0 becomes 7.
            If YAchseVonUnten Then
                Dim Raster As KachelGroesse = Me.Projektion.KachelRaster(Zoom)
                KachelOben = New KachelPunkt(Kachel.X, Raster.Hoehe - 1 - Kachel.Y)
            End If
            Dim Meldung As String = ""
            Dim Abgewiesen As Boolean = False
            Dim Oberhalb As Byte() = KachelAbruf.Hole(KachelAnschriftOberhalb(KachelOben, Zoom), Verweis, Zugang, Meldung, Abgewiesen)
            ' A missing or empty overlay leaves the base bytes unchanged.
            If Oberhalb Is Nothing OrElse Oberhalb.Length = 0 Then Return Basis

            Return Zusammenlegen(Basis, Oberhalb)
        End Function

        ''' <summary>
        ''' Returns the original base bytes whenever either image cannot be decoded or drawing
        ''' fails.
        ''' </summary>
        Private Shared Function Zusammenlegen(ByVal Unterste As Byte(), ByVal Oberhalb As Byte()) As Byte()
            Dim Unten As Image = KachelAbruf.AlsBild(Unterste)
            If Unten Is Nothing Then Return Unterste
            Try
                Dim Darueber As Image = KachelAbruf.AlsBild(Oberhalb)
                ' Early returns still run the Finally blocks, so both decoded images are disposed.
                If Darueber Is Nothing Then Return Unterste
                Try
                    ' The ARGB canvas lets transparent parts of the overlay show the base beneath
                    ' them.
                    Using Ausgabe As New Bitmap(Unten.Width, Unten.Height, PixelFormat.Format32bppArgb)
                        Using g As Graphics = Graphics.FromImage(Ausgabe)
                            g.DrawImage(Unten, 0, 0, Unten.Width, Unten.Height)
                            ' The overlay is stretched to the base tile's size, so an overlay of a
                            ' different size is rescaled.
                            g.DrawImage(Darueber, 0, 0, Unten.Width, Unten.Height)
                        End Using
                        Using Speicher As New MemoryStream()
                            Ausgabe.Save(Speicher, ImageFormat.Png)
                            Return Speicher.ToArray()
                        End Using
                    End Using
                Finally
                    Darueber.Dispose()
                End Try
            Catch
                Return Unterste
            Finally
                Unten.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Example: with a highest raster level of 15, a request for zoom 17 builds an address for
        ''' level 15. Other projections pass the zoom through unchanged.
        ''' </summary>
        Private Function GefuehrteStufe(ByVal Zoom As Integer) As Integer
            Dim WmtsProj As WmtsProjektion = TryCast(_Projektion, WmtsProjektion)
            If WmtsProj Is Nothing Then Return Zoom
            If Zoom > WmtsProj.HoechsteRasterstufe Then Return WmtsProj.HoechsteRasterstufe
            Return Zoom
        End Function

        ''' <summary>
        ''' Example: the pattern "{0}/{2}/{1}.png" with zoom 5, column 10 and row 12 gives
        ''' "5/10/12.png".
        ''' </summary>
        Private Shared Function Zusammensetzen(ByVal Muster As String, ByVal Kachel As KachelPunkt, ByVal Zoom As Integer) As String
            If Muster.Trim() = "" Then Return ""
            Try
                Return String.Format(CultureInfo.InvariantCulture, Muster, Zoom, Kachel.Y, Kachel.X)
            Catch
                Return ""
            End Try
        End Function

    End Class

End Namespace
