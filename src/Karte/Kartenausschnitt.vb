' Holds one map section rendered by KartenBild: the image, its geographic extent, zoom, resolution
' and the number of tiles that could not be drawn. It owns the image and releases it on Dispose.
Imports System.Drawing
Imports NORNERIO.Standard.WebTile.Geometrie

Namespace Karte

    Public NotInheritable Class Kartenausschnitt
        Implements IDisposable

        Private _Entsorgt As Boolean = False

        Public Property Bild As Image
        Public Property Ausdehnung As RechteckLatLng
        Public Property Zoom As Integer
        Public Property FehlendeKacheln As Integer

        ''' <summary>
        ''' True only when an image exists and no tile was missing. After Dispose it is False,
        ''' because Bild is cleared.
        ''' </summary>
        Public ReadOnly Property Vollstaendig As Boolean
            Get
                Return Bild IsNot Nothing AndAlso FehlendeKacheln = 0
            End Get
        End Property

        Public Property Aufloesung As Double

        ''' <summary>
        ''' A second call does nothing, because _Entsorgt is checked first.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _Entsorgt Then Return
            If Bild IsNot Nothing Then
                Bild.Dispose()
                Bild = Nothing
            End If
            _Entsorgt = True
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
