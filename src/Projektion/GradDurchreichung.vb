Namespace Projektion
    ''' <summary>
    ''' Durchreichung der Gradwerte ohne Umrechnung.
    ''' </summary>
    ''' <remarks>
    ''' Ost entspricht der Länge, Nord der Breite; die Einheit ist das Grad.
    ''' </remarks>
    Public NotInheritable Class GradDurchreichung
        Inherits Meterabbildung

        ''' <summary>
        ''' Meter je Grad am Äquator der Kugel mit 6378137 m Halbmesser.
        ''' </summary>
        Public Const MeterJeGrad As Double = 111319.49079327357

        ''' <summary>
        ''' The constructor is private, so this is the only instance.
        ''' </summary>
        Public Shared ReadOnly Instanz As New GradDurchreichung

        Private Sub New()
        End Sub

        Public Overrides Sub NachMeter(ByVal Lat As Double, ByVal Lng As Double, ByRef Ost As Double, _
                                       ByRef Nord As Double)
            Ost = Lng
            Nord = Lat
        End Sub

        Public Overrides Sub NachGrad(ByVal Ost As Double, ByVal Nord As Double, ByRef Lat As Double, _
                                      ByRef Lng As Double)
            Lat = Nord
            Lng = Ost
        End Sub

        Public Overrides ReadOnly Property MeterJeEinheit() As Double
            Get
                ' This is 2 * pi * 6378137 / 360. Because it differs from 1, WmtsProjektion treats
                ' this mapping as a degree grid and converts resolutions into degrees.
                Return MeterJeGrad
            End Get
        End Property
    End Class

End Namespace
