' Stand-in for the outside tile and WMS servers that the library fetches from (OpenStreetMap-like
' XYZ tile hosts and WMS services). It listens on 127.0.0.1 and draws every answer from the
' request: XYZ tiles under /tiles/{z}/{x}/{y}.png and a small WMS (GetCapabilities 1.1.1 and
' 1.3.0, GetMap) under /wms.
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Ein kleiner Kachel- und WMS-Server auf 127.0.0.1.
''' </summary>
Public NotInheritable Class Kachelserver
    Implements IDisposable

    ''' <summary>
    ''' Die Ebenen des WMS mit ihrem Titel und ihrer Zeichenfarbe.
    ''' </summary>
    Public Shared ReadOnly Ebenen As New Dictionary(Of String, Color)(StringComparer.OrdinalIgnoreCase) From {
        {"strassen", Color.Firebrick}, {"gewaesser", Color.RoyalBlue}}

    Private ReadOnly _Hoerer As New HttpListener()

    ''' <summary>
    ''' Grundanschrift, z.B. http://127.0.0.1:8080/
    ''' </summary>
    Public ReadOnly Property Anschrift As String

    Public Sub New(Port As Integer)
        Anschrift = "http://127.0.0.1:" & Port.ToString(CultureInfo.InvariantCulture) & "/"
        _Hoerer.Prefixes.Add(Anschrift)
        _Hoerer.Start()
        Dim Empfang As New Threading.Thread(AddressOf Empfange) With {.IsBackground = True}
        Empfang.Start()
    End Sub

    ''' <summary>
    ''' Ein freier Port auf 127.0.0.1.
    ''' </summary>
    Public Shared Function FreierPort() As Integer
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port As Integer = DirectCast(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        Return Port
    End Function

    Public Shared Sub Main(Argumente As String())
        Dim Port As Integer = 8080
        If Argumente.Length > 0 Then Port = Integer.Parse(Argumente(0), CultureInfo.InvariantCulture)
        Dim Server As New Kachelserver(Port)
        Console.WriteLine("Kachelserver: " & Server.Anschrift & "tiles/{z}/{x}/{y}.png und " & Server.Anschrift & "wms")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Private Sub Empfange()
        Do While _Hoerer.IsListening
            Dim Anfrage As HttpListenerContext
            Try
                Anfrage = _Hoerer.GetContext()
            Catch
                Return
            End Try
            Beantworte(Anfrage)
        Loop
    End Sub

    ''' <summary>
    ''' Any exception while answering gives HTTP 500 with the exception text in this stub. This
    ''' includes a GetMap without WIDTH, HEIGHT or BBOX, or with unparsable numbers. A WMS server
    ''' reports such errors as a ServiceException document instead.
    ''' </summary>
    Private Sub Beantworte(Anfrage As HttpListenerContext)
        Try
            Dim Pfad As String() = Anfrage.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
            If Pfad.Length = 4 AndAlso Pfad(0) = "tiles" Then
                Kachel(Anfrage.Response, Pfad)
            ElseIf Pfad.Length = 1 AndAlso Pfad(0) = "wms" Then
                Wms(Anfrage.Response, Anfrage.Request.QueryString)
            Else
                Sende(Anfrage.Response, 404, "text/plain", Encoding.UTF8.GetBytes("Nicht gefunden"))
            End If
        Catch Fehler As Exception
            Try
                Sende(Anfrage.Response, 500, "text/plain", Encoding.UTF8.GetBytes(Fehler.Message))
            Catch
            End Try
        End Try
    End Sub

    Private Shared Sub Sende(Antwort As HttpListenerResponse, Status As Integer, Inhaltstyp As String, Daten As Byte())
        Antwort.StatusCode = Status
        Antwort.ContentType = Inhaltstyp
        Antwort.ContentLength64 = Daten.Length
        Antwort.OutputStream.Write(Daten, 0, Daten.Length)
        Antwort.Close()
    End Sub

    ''' <summary>
    ''' Eine XYZ-Kachel mit ihren Nummern und Rändern, 404 außerhalb des Rasters.
    ''' </summary>
    Private Shared Sub Kachel(Antwort As HttpListenerResponse, Pfad As String())
        Dim Z, X, Y As Long
        If Not Long.TryParse(Pfad(1), Z) OrElse Not Long.TryParse(Pfad(2), X) OrElse
           Not Long.TryParse(Path.GetFileNameWithoutExtension(Pfad(3)), Y) OrElse
           Z < 0 OrElse Z > 30 OrElse X < 0 OrElse Y < 0 OrElse X >= (1L << CInt(Z)) OrElse Y >= (1L << CInt(Z)) Then
            Sende(Antwort, 404, "text/plain", Encoding.UTF8.GetBytes("Keine solche Kachel"))
            Return
        End If
        ' The tile holds no map data. It is a two-tone checkerboard chosen by the parity of X + Y,
        ' with its own z/x/y written on it, so a test can tell which tile was fetched.
        Using Bild As New Bitmap(256, 256)
            Using g As Graphics = Graphics.FromImage(Bild)
                g.Clear(If((X + Y) Mod 2 = 0, Color.FromArgb(236, 232, 220), Color.FromArgb(214, 226, 214)))
                g.DrawRectangle(Pens.DimGray, 0, 0, 255, 255)
                Using Schrift As New Font(FontFamily.GenericSansSerif, 14)
                    g.DrawString(Z & "/" & X & "/" & Y, Schrift, Brushes.Black, 8, 8)
                End Using
            End Using
            Sende(Antwort, 200, "image/png", AlsPng(Bild))
        End Using
    End Sub

    Private Shared Function AlsPng(Bild As Bitmap) As Byte()
        Using Strom As New MemoryStream()
            Bild.Save(Strom, ImageFormat.Png)
            Return Strom.ToArray()
        End Using
    End Function

    Private Sub Wms(Antwort As HttpListenerResponse, Werte As Specialized.NameValueCollection)
        Dim Fassung As String = If(Werte("VERSION"), "1.3.0")
        Select Case If(Werte("REQUEST"), "").ToUpperInvariant()
            Case "GETCAPABILITIES"
                ' Any VERSION starting with "1.1" gets the 1.1.1 document and every other value
                ' gets 1.3.0. A WMS instead negotiates down to the highest version it supports.
                Dim Dokument As XDocument = If(Fassung.StartsWith("1.1"), Faehigkeiten111(), Faehigkeiten130())
                Sende(Antwort, 200, "text/xml", Encoding.UTF8.GetBytes(Dokument.Declaration.ToString() & Dokument.ToString()))
            Case "GETMAP"
                Karte(Antwort, Werte, Fassung)
            Case Else
                Ausnahme(Antwort, Fassung, "OperationNotSupported", "Unbekannte Anfrage")
        End Select
    End Sub

    Private Shared Sub Ausnahme(Antwort As HttpListenerResponse, Fassung As String, Kennung As String, Meldung As String)
        Dim Dokument = <?xml version="1.0" encoding="UTF-8"?>
                       <ServiceExceptionReport version=<%= Fassung %>>
                           <ServiceException code=<%= Kennung %>><%= Meldung %></ServiceException>
                       </ServiceExceptionReport>
        Sende(Antwort, 200, If(Fassung.StartsWith("1.1"), "application/vnd.ogc.se_xml", "text/xml"),
              Encoding.UTF8.GetBytes(Dokument.Declaration.ToString() & Dokument.ToString()))
    End Sub

    ''' <summary>
    ''' Ein Kartenbild WIDTH x HEIGHT für BBOX: ein Gitter in Karteneinheiten und der Name jeder Ebene.
    ''' </summary>
    Private Shared Sub Karte(Antwort As HttpListenerResponse, Werte As Specialized.NameValueCollection, Fassung As String)
        ' GetMap draws no real features. Each requested layer becomes a grid of lines at a
        ' power-of-ten spacing in the BBOX units, in the layer's colour, plus its name in the top
        ' left corner.
        Dim Namen As String() = If(Werte("LAYERS"), "").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        For Each Name In Namen
            If Not Ebenen.ContainsKey(Name) Then
                Ausnahme(Antwort, Fassung, "LayerNotDefined", "Die Ebene " & Name & " gibt es nicht.")
                Return
            End If
        Next
        Dim Breite As Integer = Integer.Parse(Werte("WIDTH"), CultureInfo.InvariantCulture)
        Dim Hoehe As Integer = Integer.Parse(Werte("HEIGHT"), CultureInfo.InvariantCulture)
        Dim Box As Double() = Array.ConvertAll(Werte("BBOX").Split(","c), Function(T) Double.Parse(T, CultureInfo.InvariantCulture))
        ' WMS 1.3.0 nennt bei EPSG:4326 die Breite zuerst
        If Fassung.StartsWith("1.3") AndAlso If(Werte("CRS"), "").ToUpperInvariant() = "EPSG:4326" Then Box = {Box(1), Box(0), Box(3), Box(2)}
        Dim Durchsichtig As Boolean = String.Equals(Werte("TRANSPARENT"), "TRUE", StringComparison.OrdinalIgnoreCase)
        Using Bild As New Bitmap(Breite, Hoehe, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(Bild)
                g.Clear(If(Durchsichtig, Color.Transparent, Color.White))
                ' Gitterweite: eine Zehnerpotenz, so dass einige Linien ins Bild fallen
                Dim Schritt As Double = Math.Pow(10, Math.Floor(Math.Log10((Box(2) - Box(0)) / 2)))
                For Each Name In Namen
                    Using Stift As New Pen(Ebenen(Name), 2)
                        For Wert As Double = Math.Ceiling(Box(0) / Schritt) * Schritt To Box(2) Step Schritt
                            Dim Spalte As Single = CSng((Wert - Box(0)) / (Box(2) - Box(0)) * Breite)
                            g.DrawLine(Stift, Spalte, 0, Spalte, Hoehe)
                        Next
                        For Wert As Double = Math.Ceiling(Box(1) / Schritt) * Schritt To Box(3) Step Schritt
                            Dim Zeile As Single = CSng((Box(3) - Wert) / (Box(3) - Box(1)) * Hoehe)
                            g.DrawLine(Stift, 0, Zeile, Breite, Zeile)
                        Next
                    End Using
                    Using Schrift As New Font(FontFamily.GenericSansSerif, 10), Pinsel As New SolidBrush(Ebenen(Name))
                        g.DrawString(Name, Schrift, Pinsel, 4, 4 + 14 * Array.IndexOf(Namen, Name))
                    End Using
                Next
            End Using
            If If(Werte("FORMAT"), "").ToLowerInvariant() = "image/jpeg" Then
                Using Strom As New MemoryStream()
                    Bild.Save(Strom, ImageFormat.Jpeg)
                    Sende(Antwort, 200, "image/jpeg", Strom.ToArray())
                End Using
            Else
                Sende(Antwort, 200, "image/png", AlsPng(Bild))
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Der Abschnitt Request mit den Formaten und der Anschrift für GetMap.
    ''' </summary>
    Private Function Anforderungen() As XElement
        Return <Request>
                   <GetMap>
                       <Format>image/png</Format>
                       <Format>image/jpeg</Format>
                       <DCPType><HTTP><Get><OnlineResource xmlns:xlink="http://www.w3.org/1999/xlink" xlink:type="simple" xlink:href=<%= Anschrift & "wms?" %>/></Get></HTTP></DCPType>
                   </GetMap>
               </Request>
    End Function

    Private Function Faehigkeiten111() As XDocument
        Return <?xml version="1.0" encoding="UTF-8"?>
               <WMT_MS_Capabilities version="1.1.1">
                   <Service>
                       <Name>OGC:WMS</Name>
                       <Title>Kachelserver</Title>
                       <OnlineResource xmlns:xlink="http://www.w3.org/1999/xlink" xlink:href=<%= Anschrift %>/>
                   </Service>
                   <Capability>
                       <%= Anforderungen() %>
                       <Layer>
                           <Title>Kachelserver</Title>
                           <SRS>EPSG:3857</SRS>
                           <SRS>EPSG:4326</SRS>
                           <LatLonBoundingBox minx="-180" miny="-85.0511" maxx="180" maxy="85.0511"/>
                           <BoundingBox SRS="EPSG:3857" minx="-20037508.34" miny="-20037508.34" maxx="20037508.34" maxy="20037508.34"/>
                           <%= From Ebene In Ebenen.Keys Select <Layer queryable="0"><Name><%= Ebene %></Name><Title><%= Ebene %></Title></Layer> %>
                       </Layer>
                   </Capability>
               </WMT_MS_Capabilities>
    End Function

    Private Function Faehigkeiten130() As XDocument
        Dim Dokument = <?xml version="1.0" encoding="UTF-8"?>
                       <WMS_Capabilities version="1.3.0">
                           <Service>
                               <Name>WMS</Name>
                               <Title>Kachelserver</Title>
                               <OnlineResource xmlns:xlink="http://www.w3.org/1999/xlink" xlink:href=<%= Anschrift %>/>
                           </Service>
                           <Capability>
                               <%= Anforderungen() %>
                               <Layer>
                                   <Title>Kachelserver</Title>
                                   <CRS>EPSG:3857</CRS>
                                   <CRS>EPSG:4326</CRS>
                                   <CRS>CRS:84</CRS>
                                   <EX_GeographicBoundingBox>
                                       <westBoundLongitude>-180</westBoundLongitude>
                                       <eastBoundLongitude>180</eastBoundLongitude>
                                       <southBoundLatitude>-85.0511</southBoundLatitude>
                                       <northBoundLatitude>85.0511</northBoundLatitude>
                                   </EX_GeographicBoundingBox>
                                   <BoundingBox CRS="EPSG:4326" minx="-85.0511" miny="-180" maxx="85.0511" maxy="180"/>
                                   <%= From Ebene In Ebenen.Keys Select <Layer queryable="0"><Name><%= Ebene %></Name><Title><%= Ebene %></Title></Layer> %>
                               </Layer>
                           </Capability>
                       </WMS_Capabilities>
        ' Alle Elemente in den Namensraum des WMS 1.3.0 legen
        Dim Namensraum As XNamespace = "http://www.opengis.net/wms"
        For Each Element In Dokument.Root.DescendantsAndSelf()
            Element.Name = Namensraum + Element.Name.LocalName
        Next
        Return Dokument
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Hoerer.Close()
    End Sub

End Class
