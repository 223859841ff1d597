Namespace Wms

  ''' <summary>Ausnahme im WMS-Dienst oder in der WMS-Clientbibliothek, etwa ein Dienst ist nicht angebbar, Anfrage nicht gestellt, das Ergebnis ist keine gültige XML-Datei oder das Wurzelelement nicht erkannt.</summary>
  <Serializable>
  Public Class WmsAusnahme

    Inherits Exception

    ''' <summary>Wahr, wenn die Meldung einem Dienst entstammt.</summary>
    Public ReadOnly Property VomDienst As Boolean

    ''' <summary>Code der Ausnahme, wie vom Dienst gemeldet; bei interner Meldung leer.</summary>
    Public ReadOnly Property Kennung As String

    ''' <summary>Handwerkliches Bilden der Ausnahme durch das Programm.</summary>
    ''' <param name="Meldung">Anzeige-, Prüfbare Meldung.</param>
    Public Sub New(Meldung As String)
      ' Raised by the program itself, so VomDienst is False and Kennung is empty.
      Me.New(Meldung, False, "")
    End Sub

    ''' <summary>Über Server bestätigte Meldung eines WMS-Dienstes.</summary>
    ''' <param name="Meldung">Paraphrase.</param>
    ''' <param name="VomDienst">Quelle des Berichts.</param>
    ''' <param name="Kennung">Code. Bei interner Meldung leer.</param>
    Public Sub New(Meldung As String, VomDienst As Boolean, Kennung As String)
      MyBase.New(Meldung)
      Me.VomDienst = VomDienst
      ' Nothing is stored as "", so callers can compare Kennung without checking for null.
      Me.Kennung = If(Kennung, "")
    End Sub

    Friend Shared Function ElementFehlt(Name As String) As WmsAusnahme
      ' The message names the missing element in angle brackets, as it appears in the document.
      Return New WmsAusnahme("Im Fähigkeitsdokument fehlt das Element <" & Name & ">.")
    End Function

  End Class

End Namespace
