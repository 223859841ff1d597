Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text

Namespace Kacheln

    ''' <summary>
    ''' Anmelde-Daten, die mit jeder Anfrage an den Web-Dienst gesendet werden.
    ''' </summary>
    Public NotInheritable Class Zugangsdaten

        ''' <summary>
        ''' Art, wie diese Daten mitgeliefert werden.
        ''' </summary>
        Public ReadOnly Property Art As Zugangsart

        ''' <summary>
        ''' Benutzername für die Basic-Anmeldung.
        ''' </summary>
        Public ReadOnly Property Benutzer As String

        ''' <summary>
        ''' Kennwort zum Benutzer für die Basic-Anmeldung.
        ''' </summary>
        Public ReadOnly Property Kennwort As String

        ''' <summary>
        ''' Eine fertige Marke, als Bearer gesendet.
        ''' </summary>
        Public Property Marke As String

        ''' <summary>
        ''' Legt die Anmelde-Daten an; <c>Nothing</c> wird zu einer leeren Zeichenkette.
        ''' </summary>
        Public Sub New(Art As Zugangsart, Optional Benutzer As String = "", Optional Kennwort As String = "", Optional Marke As String = "")

            ' Nothing becomes "" so that the Trim calls in IstLeer and WeiseAus have a string to
            ' work on.
            Me.Art = Art
            Me.Benutzer = If(Benutzer, "")
            Me.Kennwort = If(Kennwort, "")
            Me.Marke = If(Marke, "")

        End Sub

        ''' <summary>
        ''' <c>True</c>, wenn keine Anmelde-Informationen enthalten sind.
        ''' </summary>
        Public ReadOnly Property IstLeer As Boolean
            Get
                ' Ohne counts as empty whatever values are stored.
                If Art = Zugangsart.Ohne Then Return True
                ' The password is not considered, so a password on its own counts as empty.
                Return Benutzer.Trim() = "" AndAlso Marke.Trim() = ""
            End Get
        End Property

        ''' <summary>
        ''' Ergänzt die gegebene Anfrage um die Zugangsdaten, soweit vorhanden.
        ''' </summary>
        Public Sub WeiseAus(Anfrage As HttpRequestMessage)
            If Anfrage Is Nothing Then Return

            ' There is no Case Else, so other kinds, Ohne among them, add no header.
            Select Case Art

                Case Zugangsart.ZugangOderMarke

                    ' Basic is used only when both the user name and the password are non-blank.
                    ' Otherwise the request falls back to the Bearer token, if one is set.
                    If Benutzer.Trim() <> "" AndAlso Kennwort.Trim() <> "" Then
                        ' Base64 of "user:password" as ISO-8859-1 bytes. For example, user "a" and
                        ' password "b" give "YTpi".
                        Dim Marke As String = Convert.ToBase64String(Encoding.GetEncoding("ISO-8859-1").GetBytes(Benutzer & ":" & Kennwort))
                        Anfrage.Headers.TryAddWithoutValidation("Authorization", "Basic " & Marke)
                    ElseIf Me.Marke.Trim() <> "" Then
                        Anfrage.Headers.TryAddWithoutValidation("Authorization", "Bearer " & Me.Marke)
                    End If

                Case Zugangsart.Marke

                    If Me.Marke.Trim() <> "" Then
                        Anfrage.Headers.TryAddWithoutValidation("Authorization", "Bearer " & Me.Marke)
                    End If

            End Select

        End Sub

    End Class

End Namespace
