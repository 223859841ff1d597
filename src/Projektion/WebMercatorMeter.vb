' Converts degrees to spherical Mercator meters on a sphere of radius 6378137 m and back; NachGrad
' is the exact inverse of NachMeter.
Namespace Projektion
    ''' <summary>
    ''' Die globale Web-Kartenprojektion auf die Kugel, eingebürgert durch
    ''' Google Maps, in Metern.
    ''' </summary>
    Public NotInheritable Class WebMercatorMeter
        Inherits Meterabbildung

        Private Const Halbmesser As Double = 6378137.0R
        Public Shared ReadOnly Instanz As New WebMercatorMeter

        Public Overrides Sub NachMeter(ByVal Lat As Double, ByVal Lng As Double, ByRef Ost As Double, _
                                       ByRef Nord As Double)
            Dim lh As Double = (Lat * Math.PI / 180)
            ' Example: Lng 180 gives π·6378137, about 20037508 m, and Lat 0 gives Nord 0.
            Ost = Halbmesser * (Lng * Math.PI / 180)
            Nord = Halbmesser * Math.Log(Math.Tan((Math.PI / 4) + (lh / 2)))
        End Sub

        Public Overrides Sub NachGrad(ByVal Ost As Double, ByVal Nord As Double, ByRef Lat As Double, _
                                      ByRef Lng As Double)
            Lng = Ost / Halbmesser * 180 / Math.PI
            ' Nord 0 gives 2·atan(1) − π/2, which is latitude 0.
            Lat = ((2 * Math.Atan(Math.Exp(Nord / Halbmesser))) - (Math.PI / 2)) * 180 / Math.PI
        End Sub
    End Class

End Namespace
