Imports System.IO
Imports System.Windows.Forms

' Die Steuerelemente teilen sich eine Nachrichtenschleife, daher laufen die Tests nacheinander.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gemeinsame Hilfen der Tests: Kachelbilder, Ordner und das Warten auf die Oberfläche.
''' </summary>
Friend Module Hilfen

    ''' <summary>
    ''' Eine einfarbige PNG-Kachel.
    ''' </summary>
    Friend Function Kachelbild(Farbe As Color) As Byte()
        Using Bild As New Bitmap(256, 256)
            Using g As Graphics = Graphics.FromImage(Bild)
                g.Clear(Farbe)
            End Using
            Using Strom As New MemoryStream()
                Bild.Save(Strom, Imaging.ImageFormat.Png)
                Return Strom.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Die Farbe eines Bildpunktes in kodierten Bilddaten.
    ''' </summary>
    Friend Function FarbeIn(Daten As Byte(), X As Integer, Y As Integer) As Color
        Using Bild As New Bitmap(New MemoryStream(Daten))
            Return Bild.GetPixel(X, Y)
        End Using
    End Function

    ''' <summary>
    ''' Ein neuer, leerer Ordner unter dem Temp-Verzeichnis.
    ''' </summary>
    Friend Function NeuerOrdner() As String
        Dim Pfad As String = Path.Combine(Path.GetTempPath(), "webtile-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Pfad)
        Return Pfad
    End Function

    ''' <summary>
    ''' Verarbeitet die Nachrichten der Oberfläche, bis die Bedingung erfüllt ist.
    ''' </summary>
    Friend Function WarteBis(Bedingung As Func(Of Boolean), Optional Millisekunden As Integer = 15000) As Boolean
        Dim Ende As Date = Date.Now.AddMilliseconds(Millisekunden)
        Do
            Application.DoEvents()
            If Bedingung() Then Return True
            Threading.Thread.Sleep(10)
        Loop While Date.Now < Ende
        Return Bedingung()
    End Function

    ''' <summary>
    ''' Zeigt das Steuerelement in einem Formular der gegebenen Innengröße.
    ''' </summary>
    Friend Function ZeigeIn(Steuerung As Control, Optional Breite As Integer = 256, Optional Hoehe As Integer = 256) As Form
        Dim Fenster As New Form With {.ClientSize = New Size(Breite, Hoehe), .StartPosition = FormStartPosition.Manual}
        Steuerung.Bounds = New Rectangle(0, 0, Breite, Hoehe)
        Fenster.Controls.Add(Steuerung)
        Fenster.Show()
        Application.DoEvents()
        Return Fenster
    End Function

    ''' <summary>
    ''' Die Farbe eines Bildpunktes im gezeichneten Steuerelement.
    ''' </summary>
    Friend Function FarbeAuf(Karte As NORNERIO.Standard.WebTile.Steuerung.WebTileViewer, X As Integer, Y As Integer) As Color
        Using Bild As Bitmap = DirectCast(Karte.AlsBild(), Bitmap)
            Return Bild.GetPixel(X, Y)
        End Using
    End Function

    ''' <summary>
    ''' Vergleicht zwei Farben ohne Rücksicht auf kleine Rundungen.
    ''' </summary>
    Friend Function Gleicht(Erwartet As Color, Tatsaechlich As Color, Optional Spiel As Integer = 8) As Boolean
        Return Math.Abs(CInt(Erwartet.R) - Tatsaechlich.R) <= Spiel AndAlso
               Math.Abs(CInt(Erwartet.G) - Tatsaechlich.G) <= Spiel AndAlso
               Math.Abs(CInt(Erwartet.B) - Tatsaechlich.B) <= Spiel
    End Function

End Module

''' <summary>
''' Ein Kartendienst der Tests, der jede Kachel aus einer Liste liefert und die Abrufe zählt.
''' </summary>
Friend Class ZaehlDienst
    Inherits NORNERIO.Standard.WebTile.Provider.WebTileProvider

    Private ReadOnly _Kennung As Guid
    Public ReadOnly Kacheln As New Dictionary(Of String, Byte())
    Public Aufrufe As Integer = 0
    Public Ersatz As Byte() = Nothing

    Public Sub New(Optional Kennung As Guid = Nothing)
        _Kennung = If(Kennung = Guid.Empty, Guid.NewGuid(), Kennung)
    End Sub

    Public Overrides ReadOnly Property Kennung As Guid
        Get
            Return _Kennung
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Zähldienst"
        End Get
    End Property

    Public Overrides ReadOnly Property Projektion As NORNERIO.Standard.WebTile.Projektion.Projektion
        Get
            Return NORNERIO.Standard.WebTile.Projektion.MercatorProjektion.Instanz
        End Get
    End Property

    Public Overrides Function KachelAnschrift(Kachel As NORNERIO.Standard.WebTile.Geometrie.KachelPunkt, Zoom As Integer) As String
        Return Zoom & "/" & Kachel.X & "/" & Kachel.Y
    End Function

    Public Overrides Function HoleKachel(Kachel As NORNERIO.Standard.WebTile.Geometrie.KachelPunkt, Zoom As Integer) As Byte()
        Threading.Interlocked.Increment(Aufrufe)
        Dim Daten As Byte() = Nothing
        SyncLock Kacheln
            If Kacheln.TryGetValue(KachelAnschrift(Kachel, Zoom), Daten) Then Return Daten
        End SyncLock
        Return Ersatz
    End Function

End Class

''' <summary>
''' Der Stand-in-Server für Kacheln und WMS, einmal für alle Tests gestartet.
''' </summary>
Friend Module Server

    Private ReadOnly _Stub As New Lazy(Of Kachelserver)(Function() New Kachelserver(Kachelserver.FreierPort()))

    Friend ReadOnly Property Stub As Kachelserver
        Get
            Return _Stub.Value
        End Get
    End Property

End Module

''' <summary>
''' Ein eigener Server der Tests, der nach Vorgabe falsch antwortet und die Anfragen mitschreibt.
''' </summary>
Friend NotInheritable Class Pruefserver
    Implements IDisposable

    Private ReadOnly _Hoerer As New Net.HttpListener()
    Public ReadOnly Anschrift As String
    ''' <summary>
    ''' Pfad und Kopfzeilen jeder Anfrage.
    ''' </summary>
    Public ReadOnly Anfragen As New List(Of KeyValuePair(Of String, Specialized.NameValueCollection))

    Public Sub New(Antworte As Action(Of Net.HttpListenerContext))
        Anschrift = "http://127.0.0.1:" & Kachelserver.FreierPort() & "/"
        _Hoerer.Prefixes.Add(Anschrift)
        _Hoerer.Start()
        Dim Empfang As New Threading.Thread(
            Sub()
                Do While _Hoerer.IsListening
                    Try
                        Dim Anfrage = _Hoerer.GetContext()
                        SyncLock Anfragen
                            Anfragen.Add(New KeyValuePair(Of String, Specialized.NameValueCollection)(
                                Anfrage.Request.Url.PathAndQuery, New Specialized.NameValueCollection(Anfrage.Request.Headers)))
                        End SyncLock
                        Threading.ThreadPool.QueueUserWorkItem(Sub() Antworte(Anfrage))
                    Catch
                        Return
                    End Try
                Loop
            End Sub) With {.IsBackground = True}
        Empfang.Start()
    End Sub

    Public ReadOnly Property Anzahl As Integer
        Get
            SyncLock Anfragen
                Return Anfragen.Count
            End SyncLock
        End Get
    End Property

    Public Shared Sub Sende(Anfrage As Net.HttpListenerContext, Status As Integer, Optional Inhaltstyp As String = "image/png", Optional Daten As Byte() = Nothing)
        Anfrage.Response.StatusCode = Status
        Anfrage.Response.ContentType = Inhaltstyp
        If Daten IsNot Nothing Then Anfrage.Response.OutputStream.Write(Daten, 0, Daten.Length)
        Anfrage.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Hoerer.Close()
    End Sub

End Class
