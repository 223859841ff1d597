Namespace Geometrie

    ' Eine Größe in Bildpunkten oder Kacheln, als Breite und Höhe.
    Public Structure KachelGroesse

        ''' <summary>
        ''' A tile size of Leer makes the integer division in BildpunktZuKachel throw
        ''' DivideByZeroException; NachKachel returns 0/0 instead.
        ''' </summary>
        Public Shared ReadOnly Leer As New KachelGroesse(0, 0)

        ''' <summary>
        ''' Used for the tile size in pixels (Projektion.KachelGroesse), the tile count per zoom
        ''' (KachelRaster) and their product in pixels (BildpunktRaster).
        ''' </summary>
        Public Property Breite As Long
        Public Property Hoehe As Long

        Public Sub New(Breite As Long, Hoehe As Long)
            Me.Breite = Breite
            Me.Hoehe = Hoehe
        End Sub

        ' Die Rückgabe für Ausgaben ins Log
        Public Overrides Function ToString() As String
            Return Breite.ToString() & " x " & Hoehe.ToString()
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj IsNot KachelGroesse Then Return False
            Dim anderes As KachelGroesse = DirectCast(obj, KachelGroesse)
            Return Breite = anderes.Breite AndAlso Hoehe = anderes.Hoehe
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Breite.GetHashCode Xor Hoehe.GetHashCode()
        End Function

        ' Da es eine Struktur ist, ist die Funktion Equals das Gleich-Gleich
        Public Shared Operator =(Links As KachelGroesse, Rechts As KachelGroesse) As Boolean
            Return Links.Equals(Rechts)
        End Operator

        ' Da es eine Struktur ist, ist die Funktion Equals Not das UNgleich
        Public Shared Operator <>(Links As KachelGroesse, Rechts As KachelGroesse) As Boolean
            Return Not Links.Equals(Rechts)
        End Operator

    End Structure

End Namespace
