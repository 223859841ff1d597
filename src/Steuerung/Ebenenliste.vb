' Keeps the map layers in order and raises one Geaendert event when the list changes or when any
' member layer reports its own change. The overridden Collection hooks subscribe each inserted
' layer and unsubscribe each removed or replaced one, so forwarded events only come from current
' members. Nothing entries are allowed and skipped.
Namespace Steuerung


  ''' <summary>
  ''' Liste der Kartenebenen.
  ''' </summary>
  Public Class Ebenenliste
    Inherits ObjectModel.Collection(Of Kartenebene)

    Public Event Geaendert()

    ''' <summary>
    ''' Verschiebt eine Ebene von Position Von nach Position Nach.
    ''' </summary>
    Public Sub Verschiebe(Von As Integer, Nach As Integer)
      If Von < 0 OrElse Von >= Count Then Return
      If Nach < 0 OrElse Nach >= Count Then Return
      If Von = Nach Then Return
      Dim Ebene As Kartenebene = Item(Von)
      ' Removal and insertion each raise Geaendert, so a move reports twice. Nach indexes the
      ' shortened list, e.g. Count 3, Von 0, Nach 2 puts the layer last.
      RemoveAt(Von)
      Insert(Nach, Ebene)
    End Sub

    ''' <summary>
    ''' Liefert die erste Ebene mit diesem Namen oder Nothing.
    ''' </summary>
    Public Function NachName(Name As String) As Kartenebene
      For Each Ebene In Me
        ' Comparison is ordinal and case-insensitive; the first match in list order wins.
        If Ebene IsNot Nothing AndAlso String.Equals(Ebene.Name, Name, StringComparison.OrdinalIgnoreCase) Then Return Ebene
      Next
      Return Nothing
    End Function

    Public Function EnthaeltName(Name As String) As Boolean
      Return NachName(Name) IsNot Nothing
    End Function

    Public ReadOnly Property Namen As List(Of String)
      Get
        Dim Liste As New List(Of String)
        For Each Ebene In Me
          If Ebene IsNot Nothing Then Liste.Add(Ebene.Name)
        Next
        Return Liste
      End Get
    End Property

    Protected Overrides Sub InsertItem(index As Integer, item As Kartenebene)
      MyBase.InsertItem(index, item)
      Horche(item)
      RaiseEvent Geaendert()
    End Sub

    Protected Overrides Sub SetItem(index As Integer, item As Kartenebene)
      ' The old layer is unsubscribed first so its later changes stop reaching this list.
      Ueberhoere(MyBase.Item(index))
      MyBase.SetItem(index, item)
      Horche(item)
      RaiseEvent Geaendert()
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
      Ueberhoere(Item(index))
      MyBase.RemoveItem(index)
      RaiseEvent Geaendert()
    End Sub

    Protected Overrides Sub ClearItems()
      Dim WarLeer As Boolean = (Count = 0)
      For Each Ebene In Me
        Ueberhoere(Ebene)
      Next
      MyBase.ClearItems()
      ' Clearing an empty list stays silent.
      If Not WarLeer Then RaiseEvent Geaendert()
    End Sub

    Private Sub Horche(Ebene As Kartenebene)
      If Ebene Is Nothing Then Return
      ' A layer added twice is subscribed twice, so one change then raises Geaendert twice.
      AddHandler Ebene.Geaendert, AddressOf Melde
    End Sub

    Private Sub Ueberhoere(Ebene As Kartenebene)
      If Ebene Is Nothing Then Return
      RemoveHandler Ebene.Geaendert, AddressOf Melde
    End Sub

    Private Sub Melde()
      RaiseEvent Geaendert()
    End Sub

  End Class

End Namespace
