Imports System.Globalization
Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Projektion
Namespace Provider
    ''' <summary>
    ''' Tile source built from a template with the placeholders {s}, {z2}, {z}, {x} and {y}.
    ''' </summary>
    Public NotInheritable Class UrlKachelProvider
        Inherits WebTileProvider

        Private ReadOnly _Kennung As Guid
        Private ReadOnly _Name As String
        Private ReadOnly _Projektion As Projektion.Projektion
        ''' <summary>
        ''' Template text in which KachelAnschrift replaces the placeholders; any other text is kept
        ''' as written.
        ''' </summary>
        Private ReadOnly _Muster As String
        ''' <summary>
        ''' Each character is one server letter to choose from; an empty string means {s} gets no
        ''' letter.
        ''' </summary>
        Private ReadOnly _Rechner As String
        Private ReadOnly _MinZoom As Integer
        Private ReadOnly _MaxZoom As Integer
        ''' <summary>
        ''' Only YAchseVonUnten returns this value; KachelAnschrift writes Kachel.Y unchanged
        ''' whether it is True or False, so no row flip happens in this class.
        ''' </summary>
        Private ReadOnly _YVonUnten As Boolean
        Private ReadOnly _Verweis As String

        ''' <summary>
        ''' Stores every argument unchanged; when left out, the optional ones give no server
        ''' letters, a Y axis counted from the top and an empty reference.
        ''' </summary>
        Public Sub New(ByVal Kennung As Guid, ByVal Name As String, ByVal Projektion As Projektion.Projektion,
                       ByVal Muster As String, ByVal MinZoom As Integer, ByVal MaxZoom As Integer,
                       Optional ByVal Rechner As String = "", Optional ByVal YVonUnten As Boolean = False,
                       Optional ByVal Verweis As String = "")
            _Kennung = Kennung
            _Name = Name
            _Projektion = Projektion
            _Muster = Muster
            _MinZoom = MinZoom
            _MaxZoom = MaxZoom
            _Rechner = Rechner
            _YVonUnten = YVonUnten
            _Verweis = Verweis
        End Sub

        Public Overrides ReadOnly Property Kennung() As Guid
            Get
                Return _Kennung
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Projektion() As Projektion.Projektion
            Get
                Return _Projektion
            End Get
        End Property

        Public Overrides ReadOnly Property MinZoom() As Integer
            Get
                Return _MinZoom
            End Get
        End Property

        Public Overrides ReadOnly Property MaxZoom() As Integer
            Get
                Return _MaxZoom
            End Get
        End Property

        Public Overrides ReadOnly Property YAchseVonUnten() As Boolean
            Get
                Return _YVonUnten
            End Get
        End Property

        Public Overrides ReadOnly Property Verweis() As String
            Get
                Return _Verweis
            End Get
        End Property

        Public ReadOnly Property Muster() As String
            Get
                Return _Muster
            End Get
        End Property

        Public Overrides Function KachelAnschrift(ByVal Kachel As KachelPunkt, ByVal Zoom As Integer) As String
            ' The invariant culture keeps numbers as plain digits, so the address does not depend
            ' on the machine's regional settings.
            Dim Kultur As CultureInfo = CultureInfo.InvariantCulture
            Dim Anschrift As String = _Muster
            ' The replacements run one after another on the result, and each Replace substitutes
            ' every occurrence of its placeholder; "{z}" is not part of "{z2}", so the two zoom
            ' forms do not interfere.
            Anschrift = Anschrift.Replace("{s}", RechnerFuer(Kachel))
            ' {z2} is the zoom padded to two digits, for example 7 becomes "07".
            Anschrift = Anschrift.Replace("{z2}", Zoom.ToString("00", Kultur))
            Anschrift = Anschrift.Replace("{z}", Zoom.ToString(Kultur))
            ' With the template "{z}/{x}/{y}.png", zoom 5, X 10 and Y 12, the result is
            ' "5/10/12.png".
            Anschrift = Anschrift.Replace("{x}", Kachel.X.ToString(Kultur))
            Anschrift = Anschrift.Replace("{y}", Kachel.Y.ToString(Kultur))
            Return Anschrift
        End Function

        ''' <summary>
        ''' Chooses the server letter from the tile position alone; the zoom plays no part, so equal
        ''' X and Y at different zooms get the same letter.
        ''' </summary>
        Private Function RechnerFuer(ByVal Kachel As KachelPunkt) As String
            ' With no server letters, {s} is replaced by an empty string.
            If _Rechner.Length = 0 Then Return ""
            ' Spreads tiles over the server letters, and the same tile always gets the same
            ' letter. With "abc", X 3 and Y 1 give 5 mod 3 = 2, which is "c".
            Dim Index As Integer = (Kachel.X + (2 * Kachel.Y)) Mod _Rechner.Length
            ' Takes exactly one character, so each server choice is one letter of _Rechner; with
            ' "ab", X 2 and Y 0 give 2 mod 2 = 0, which is "a".
            Return _Rechner.Substring(Index, 1)
        End Function
    End Class
End Namespace
