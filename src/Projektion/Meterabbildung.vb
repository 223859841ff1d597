Namespace Projektion

    ''' <summary>
    ''' Converts between degrees and projected metres.
    ''' </summary>
    Public MustInherit Class Meterabbildung

        ' Rückgaben im Meter
        Public MustOverride Sub NachMeter(Lat As Double, Lng As Double, ByRef Ost As Double, ByRef Nord As Double)

        ' Rückgabe in Breitengrad und Längengrad
        Public MustOverride Sub NachGrad(Ost As Double, Nord As Double, ByRef Lat As Double, ByRef Lng As Double)

        ' Wieviel Meter entsprechen in dieser Projektion dem Maß 1?
        Public Overridable ReadOnly Property MeterJeEinheit As Double
            Get
                ' 1 means projected units are metres; subclasses with other units override this.
                Return 1
            End Get
        End Property

    End Class

End Namespace
