Namespace Steuerung


  ''' <summary>
  ''' Eine Liste von Zeichen-Objekten (Markierungen, Vielecke, Linienzuege).
  ''' Loest ein Geaendert-Event aus, wenn sich der Inhalt aendert, und erlaubt
  ''' Massen-Einfuegen.
  ''' </summary>
  Public Class Zeichenliste(Of T)
    Inherits ObjectModel.Collection(Of T)

    Public Event Geaendert()

    Protected Overrides Sub InsertItem(index As Integer, item As T)
      MyBase.InsertItem(index, item)
      RaiseEvent Geaendert()
    End Sub

    Protected Overrides Sub SetItem(index As Integer, item As T)
      MyBase.SetItem(index, item)
      RaiseEvent Geaendert()
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
      MyBase.RemoveItem(index)
      RaiseEvent Geaendert()
    End Sub

    Protected Overrides Sub ClearItems()
      ' Clearing an already empty list raises no event.
      Dim WarLeer As Boolean = (Count = 0)
      MyBase.ClearItems()
      If Not WarLeer Then RaiseEvent Geaendert()
    End Sub

    ''' <summary>
    ''' Fuegt alle Eintraege an und meldet genau einmal.
    ''' </summary>
    Public Sub AddRange(Eintraege As IEnumerable(Of T))
      ' If enumeration fails partway, the entries added so far stay and no event is raised.
      If Eintraege Is Nothing Then Return
      Dim Anzahl As Integer = 0
      For Each Eintrag In Eintraege
        ' MyBase.InsertItem bypasses the override's per-item event. Inserting at Count appends.
        MyBase.InsertItem(Count, Eintrag)
        Anzahl += 1
      Next
      If Anzahl > 0 Then RaiseEvent Geaendert()
    End Sub

  End Class

End Namespace
