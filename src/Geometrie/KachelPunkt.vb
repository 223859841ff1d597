Namespace Geometrie

    ' Ein Punkt in Bildpunkten oder Kachelnummern, als X und Y.
    Public Structure KachelPunkt

        ''' <summary>
        ''' Leer equals any KachelPunkt at 0/0; there is no separate empty flag.
        ''' </summary>
        Public Shared ReadOnly Leer As New KachelPunkt(0, 0)

        ''' <summary>
        ''' Signed Long: NachKachel can yield negative tile numbers for pixels left of or above the
        ''' origin.
        ''' </summary>
        Public Property X As Long
        Public Property Y As Long

        Public Sub New(X As Long, Y As Long)
            Me.X = X
            Me.Y = Y
        End Sub

        ' Die Rückgabe für Ausgaben ins Log
        Public Overrides Function ToString() As String
            Return X.ToString() & "/" & Y.ToString()
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj IsNot KachelPunkt Then Return False
            Dim anderes As KachelPunkt = DirectCast(obj, KachelPunkt)
            ' Exact comparison of both coordinates; = and <> rely on it.
            Return X = anderes.X AndAlso Y = anderes.Y
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return X.GetHashCode Xor Y.GetHashCode()
        End Function

        ' Da es eine Struktur ist, ist die Funktion Equals das Gleich-Gleich
        Public Shared Operator =(Links As KachelPunkt, Rechts As KachelPunkt) As Boolean
            Return Links.Equals(Rechts)
        End Operator

        ' Da es eine Struktur ist, ist die Funktion Equals Not das UNgleich
        Public Shared Operator <>(Links As KachelPunkt, Rechts As KachelPunkt) As Boolean
            Return Not Links.Equals(Rechts)
        End Operator

    End Structure

End Namespace
