Namespace Steuerung


  ''' <summary>
  ''' Eine Kartenebene bündelt Markierungen, Vielecke und Linienzüge mit
  ''' Name und Sichtbarkeit. Geometrie-Änderungen melden die enthaltenen
  ''' Zeichenlisten automatisch.
  ''' </summary>
  Public Class Kartenebene

    Public Property Name As String = ""
    Public Property Tag As Object
    Public Property IstSichtbar As Boolean
      Get
        Return _IstSichtbar
      End Get
      Set(value As Boolean)
        ' Setting the same value raises no Geaendert.
        If value = _IstSichtbar Then Return
        _IstSichtbar = value
        RaiseEvent Geaendert()
      End Set
    End Property
    Private _IstSichtbar As Boolean = True
    ''' <summary>
    ''' Changing Name, Tag or NimmtTreffer raises nothing. Call HatSichGeaendert for those.
    ''' </summary>
    Public Property NimmtTreffer As Boolean = True

    ''' <summary>
    ''' Markierungen dieser Ebene.
    ''' </summary>
    Public ReadOnly Property Markierungen As New Zeichenliste(Of Markierung)

    ''' <summary>
    ''' Vielecke dieser Ebene.
    ''' </summary>
    Public ReadOnly Property Vielecke As New Zeichenliste(Of Vieleck)

    ''' <summary>
    ''' Linienzuege dieser Ebene.
    ''' </summary>
    Public ReadOnly Property Linienzuege As New Zeichenliste(Of Linienzug)

    Public Event Geaendert()

    Public Sub New()
      ' Both constructors must call Verbinde, or changes to the lists are never forwarded.
      Verbinde()
    End Sub

    Public Sub New(Name As String)
      Me.Name = Name
      Verbinde()
    End Sub

    ''' <summary>
    ''' Forwards every list event as this layer's own Geaendert.
    ''' </summary>
    Private Sub Verbinde()
      AddHandler Markierungen.Geaendert, AddressOf Melde
      AddHandler Vielecke.Geaendert, AddressOf Melde
      AddHandler Linienzuege.Geaendert, AddressOf Melde
    End Sub

    Private Sub Melde()
      RaiseEvent Geaendert()
    End Sub

    ''' <summary>
    ''' Wird aufgerufen, wenn sich Sicht- oder Konfig-Eigenschaften der Ebene
    ''' aendern, die nicht von den Zeichenlisten gemeldet werden.
    ''' </summary>
    Public Sub HatSichGeaendert()
      RaiseEvent Geaendert()
    End Sub

    ''' <summary>
    ''' Entfernt alle Geometrien der Ebene.
    ''' </summary>
    Public Sub Leere()
      ' Each non-empty list reports on its own, so clearing can raise up to three events.
      Markierungen.Clear()
      Vielecke.Clear()
      Linienzuege.Clear()
    End Sub

    Public ReadOnly Property IstLeer As Boolean
      Get
        Return Markierungen.Count = 0 AndAlso Vielecke.Count = 0 AndAlso Linienzuege.Count = 0
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return Name
    End Function

  End Class

End Namespace
