Imports System.Data.Common
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Projektion

Namespace Provider

  ''' <summary>
  ''' Beliefert die Karte mit eigenen Pixelrastern, die zuvor der Entwickler abgelegt hat. Die Kacheln kommen entweder aus einem Verzeichnisbaum (mit <c>\4\5\6.png</c> zu Zoomstufe 4, Spalte 5, Zeile 6), oder aus einer einzigen Bestandsdatei im Format SQLite3 gemäß MBTiles-Spezifikation. Unterstützt werden diese Formate:
  ''' <list type="bullet">
  ''' <item>- MBTiles Version 1.3</item>
  ''' </list>
  ''' </summary>
  ''' <remarks>
  ''' <list type="bullet">
  ''' <item>https://github.com/mapbox/mbtiles-spec/blob/master/1.3/spec.md</item>
  ''' <item>https://github.com/mapbox/mbtiles-spec/blob/master/1.3/schema.sql</item>
  ''' </list>
  ''' </remarks>
  Public NotInheritable Class OertlicherKachelProvider

    Inherits WebTileProvider

    Implements IDisposable

    ''' <summary>
    ''' Vollständiger Name (und Version) der externen Datenbanktechnik.
    ''' </summary>
    Private Const TreiberName As String = "System.Data.SQLite.SQLiteConnection, System.Data.SQLite"

    ''' <summary>
    ''' Standardisierte Bildformate für Kacheln laut MBTiles.
    ''' </summary>
    Private Shared ReadOnly Endungen() As String = {".png", ".jpg", ".jpeg", ".gif", ".tif"}

    ' DIE ÖFFENTLICHEN ------------------------------------------------------------------------------

    ''' <summary>
    ''' Anbinden einer Kachelablage in Bildpunkten, deren Zoomstufen als Unterverzeichnisse liegen.
    ''' </summary>
    ''' <param name="Verzeichnis">Vollständiger Pfad zu dem Ordner, in dem Zoomstufen mit Bildpunktkacheln erwartet werden.</param>
    ''' <returns>Neuer Kachelanbieter oder Nichts bei Fehlschlag.</returns>
    Public Shared Function AusVerzeichnis(Verzeichnis As String) As OertlicherKachelProvider
      If String.IsNullOrWhiteSpace(Verzeichnis) Then Return Nothing
      If Not Directory.Exists(Verzeichnis) Then Return Nothing
      Dim Ordner As New DirectoryInfo(Verzeichnis)
      ' Wurzelverzeichnis festlegen
      Dim Wurzel As String = Ordner.FullName
      ' Later paths are built by plain concatenation (Wurzel & "Metadata.xml", Wurzel & zoom), so
      ' the trailing backslash must be present.
      If Not Wurzel.EndsWith("\") Then Wurzel = Wurzel & "\"
      ' Zoomstufen bestimmen
      Dim Kleinst As Integer = -1
      ' -1 marks "no zoom folder found yet"; the first numeric folder replaces it.
      Dim Groesst As Integer = -1
      For Each Unter In Ordner.GetDirectories
        Dim Stufe As Integer
        ' Only subfolders whose names parse as integers count as zoom levels; any other folder is
        ' ignored.
        If Not Integer.TryParse(Unter.Name.Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, Stufe) Then
          Continue For
        End If
        If Kleinst = -1 OrElse Stufe < Kleinst Then Kleinst = Stufe
        If Stufe > Groesst Then Groesst = Stufe
      Next
      ' Without any numeric subfolder the range defaults to 0 to 18.
      If Kleinst = -1 Then Kleinst = 0
      If Groesst = -1 Then Groesst = 18
      ' Working out the identity may create or update Metadata.xml in this folder.
      Dim Ergebnis As New OertlicherKachelProvider(
        Kennung:=KennungAusMetadaten(Wurzel),
        Name:=Ordner.Name,
        Verzeichnis:=Wurzel,
        Datei:="",
        MinZoom:=Kleinst,
        MaxZoom:=Groesst)
      ' Vermerk steht in der Metadata.xml
      Ergebnis.Copyright = AusMetadaten(Wurzel & "Metadata.xml", "copyright").Trim
      ' Abdeckungsgebiet aus Kacheln ermitteln
      Ergebnis._Gueltig = GebietAusBaum(Wurzel, Groesst)
      Return Ergebnis
    End Function

    ''' <summary>
    ''' Abdecken des largest tile source zwecks Bounds aus Kacheln (wie MBTiles es erwartet).
    ''' </summary>
    ''' <param name="Verzeichnis">Wurzelverzeichnis der Zoomstufen mit abschließendem Backslash.</param>
    ''' <param name="Stufe">Berücksichtigende größte Zoomstufe.</param>
    ''' <returns>Einhüllend aller Kacheln.</returns>
    Private Shared Function GebietAusBaum(Verzeichnis As String, Stufe As Integer) As RechteckLatLng
      Try
        ' Unterverzeichnis der Zoomstufe öffnen
        Dim Pfad As String = Verzeichnis & Stufe.ToString(Globalization.CultureInfo.InvariantCulture)
        ' A missing zoom folder gives Leer, and Gueltig then falls back to the base class value.
        If Not Directory.Exists(Pfad) Then Return RechteckLatLng.Leer
        ' Minimum starts at MaxValue and maximum at MinValue, so the first parsed value sets both.
        Dim SpaltenMin As Long = Long.MaxValue
        Dim SpaltenMax As Long = Long.MinValue
        Dim ZeilenMin As Long = Long.MaxValue
        Dim ZeilenMax As Long = Long.MinValue
        For Each Unterordner In New DirectoryInfo(Pfad).GetDirectories
          Dim Spalte As Long
          ' Column folders with non-numeric names are skipped.
          If Not Long.TryParse(Unterordner.Name.Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, Spalte) Then Continue For
          Dim HatKachel As Boolean = False
          ' Alle Kacheldaten aufzählen
          For Each Kachel In Unterordner.GetFiles
            Dim Zeile As Long
            ' Any file extension counts here, while AusBaum only tries the extensions in Endungen.
            If Not Long.TryParse(Path.GetFileNameWithoutExtension(Kachel.Name).Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, Zeile) Then Continue For
            HatKachel = True
            If Zeile < ZeilenMin Then ZeilenMin = Zeile
            If Zeile > ZeilenMax Then ZeilenMax = Zeile
          Next
          ' A column only counts if it holds at least one file with a numeric row name.
          If HatKachel Then
            If Spalte < SpaltenMin Then SpaltenMin = Spalte
            If Spalte > SpaltenMax Then SpaltenMax = Spalte
          End If
        Next
        ' When no tile was found, the minimum is still above the maximum.
        If SpaltenMin > SpaltenMax OrElse ZeilenMin > ZeilenMax Then Return RechteckLatLng.Leer
        ' Folder rows already count from the top (XYZ), so unlike GebietAusBestand no row
        ' conversion is needed.
        Return GebietAusKacheln(New MercatorProjektion, Stufe, SpaltenMin, SpaltenMax, ZeilenMin, ZeilenMax)
      Catch
        Return RechteckLatLng.Leer
      End Try
    End Function

    ''' <summary>
    ''' Ansprechen einer SQLite-Datei, in der Kacheldaten liegen.
    ''' </summary>
    ''' <param name="Datei">Vollständiger Pfad zu der Datenbankdatei.</param>
    ''' <returns>Neuer Kachelanbieter oder Nichts bei Fehlschlag.</returns>
    Public Shared Function AusDatei(Datei As String) As OertlicherKachelProvider
      If String.IsNullOrWhiteSpace(Datei) Then Return Nothing
      ' Every later use of the path trims it too, so check and use refer to the same file.
      If Not File.Exists(Datei.Trim) Then Return Nothing
      ' Inhalte ermitteln
      Dim Kennung As Guid = Guid.Empty
      Dim Copyright As String = ""
      Dim Name As String = ""
      Dim MinStufe As Integer = 0
      Dim MaxStufe As Integer = 18
      Dim KennungImProgramm As Boolean = False
      Try
        Dim Verbindung As DbConnection = Oeffne(Datei.Trim)
        ' Nothing here means the SQLite driver could not be loaded or instantiated.
        If Verbindung Is Nothing Then Return Nothing
        Using Verbindung
          Verbindung.Open()
          ' Tabelle "tiles" (für den Bildinhalt) ist Pflicht
          If AlsText(Verbindung, "SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name='tiles'").Trim = "0" Then Return Nothing
          ' Vector tile formats are rejected, because this provider only hands out stored image
          ' bytes.
          Select Case AlsText(Verbindung, "SELECT value FROM metadata WHERE name='format'").Trim.ToLowerInvariant
            Case "pbf", "mvt"
              Return Nothing
          End Select
          ' A missing or unreadable guid leaves Kennung empty; that case is handled below.
          Guid.TryParse(AlsText(Verbindung, "SELECT value FROM metadata WHERE name='guid'").Trim, Kennung)
          Copyright = AlsText(Verbindung, "SELECT value FROM metadata WHERE name='attribution'").Trim
          ' Wenn Name nicht angegeben ist, wird der Dateiname abzüglich der Endung verwendet
          Name = AlsText(Verbindung, "SELECT value FROM metadata WHERE name='name'").Trim
          ' Zoomstufen
          If Not Integer.TryParse(AlsText(Verbindung, "SELECT value FROM metadata WHERE name='minzoom'").Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, MinStufe) Then
            Integer.TryParse(AlsText(Verbindung, "SELECT MIN(zoom_level) FROM tiles").Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, MinStufe)
          End If
          If Not Integer.TryParse(AlsText(Verbindung, "SELECT value FROM metadata WHERE name='maxzoom'").Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, MaxStufe) Then
            ' A failed TryParse writes 0, so the default of 18 has to be set again explicitly.
            If Not Integer.TryParse(AlsText(Verbindung, "SELECT MAX(zoom_level) FROM tiles").Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, MaxStufe) Then MaxStufe = 18
          End If
          If Kennung = Guid.Empty Then
            ' Es steht keine Kennung in der Tabelle "metadata" - die erzeugte nach dem Namen wird in diese eingetragen
            Kennung = KennungAusName(Path.GetFileName(Datei.Trim))
            KennungImProgramm = True
          End If
        End Using
      Catch
        ' Any database error rejects the file, including a missing metadata table, which makes the
        ' queries above throw.
        Return Nothing
      End Try
      If Kennung = Guid.Empty Then Return Nothing
      ' Written only after the reading connection is closed. If writing fails, the same identity
      ' is derived again from the name on the next load.
      If KennungImProgramm Then MerkeKennung(Datei.Trim, Kennung)
      ' Metabestand des Dienstes
      Dim Ergebnis As New OertlicherKachelProvider(
        Kennung:=Kennung,
        Name:=If(Name = "", Path.GetFileNameWithoutExtension(Datei.Trim), Name),
        Verzeichnis:="",
        Datei:=Datei.Trim,
        MinZoom:=MinStufe,
        MaxZoom:=MaxStufe)
      Ergebnis.Copyright = Copyright
      ' Abdeckungsgebiet ermitteln
      Ergebnis._Gueltig = GebietAusBestand(Datei.Trim, MaxStufe)
      Return Ergebnis
    End Function

    ''' <summary>
    ''' Abdecken des largest tile source zwecks SW-NO-Ecke aus dem größten Zoomlevel (wie MBTiles es erwartet).
    ''' </summary>
    ''' <param name="Datei">Voller Pfad zum Bestand.</param>
    ''' <param name="Stufe">Berücksichtigende größte Zoomstufe.</param>
    ''' <returns>Einhüllend aller Kacheln.</returns>
    Private Shared Function GebietAusBestand(Datei As String, Stufe As Integer) As RechteckLatLng
      Try
        Dim Verbindung As DbConnection = Oeffne(Datei)
        If Verbindung Is Nothing Then Return RechteckLatLng.Leer
        Using Verbindung
          Verbindung.Open()
          ' Besser die bounds als Tabelle metadata verwenden [westlich, südlich, östlich, nördlich]
          Dim BoundsText As String = AlsText(Verbindung, "SELECT value FROM metadata WHERE name='bounds'").Trim
          If BoundsText <> "" Then
            Dim Teile() As String = BoundsText.Split({","c}, StringSplitOptions.None)
            If Teile.Length = 4 Then
              Dim w, s, o, n As Double
              If Double.TryParse(Teile(0).Trim, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, w) AndAlso
                Double.TryParse(Teile(1).Trim, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, s) AndAlso
                Double.TryParse(Teile(2).Trim, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, o) AndAlso
                Double.TryParse(Teile(3).Trim, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, n) Then
                ' Only used if east exceeds west and north exceeds south. Any other box, including
                ' one crossing the antimeridian, falls through to the tile extents.
                If o > w AndAlso n > s Then Return RechteckLatLng.AusKanten(w, n, o, s)
              End If
            End If
          End If
          ' Abdeckungsgebiet des größtes Zoomlevel in SQLite abfragen
          Dim minX, MaxX, MinY, MaxY As Long
          ' With no tile at this zoom, MIN and MAX return NULL. AlsText turns that into "", the
          ' parse fails and the result is Leer.
          If Not Long.TryParse(AlsText(Verbindung, "SELECT MIN(tile_column) FROM tiles WHERE zoom_level=" & Stufe.ToString(Globalization.CultureInfo.InvariantCulture)).Trim, minX) Then Return RechteckLatLng.Leer
          If Not Long.TryParse(AlsText(Verbindung, "SELECT MAX(tile_column) FROM tiles WHERE zoom_level=" & Stufe.ToString(Globalization.CultureInfo.InvariantCulture)).Trim, MaxX) Then Return RechteckLatLng.Leer
          If Not Long.TryParse(AlsText(Verbindung, "SELECT MIN(tile_row) FROM tiles WHERE zoom_level=" & Stufe.ToString(Globalization.CultureInfo.InvariantCulture)).Trim, MinY) Then Return RechteckLatLng.Leer
          If Not Long.TryParse(AlsText(Verbindung, "SELECT MAX(tile_row) FROM tiles WHERE zoom_level=" & Stufe.ToString(Globalization.CultureInfo.InvariantCulture)).Trim, MaxY) Then Return RechteckLatLng.Leer
          ' Gebiet aus MBTiles (TMS) in meine WMTS-Kachelwerte umrechnen
          Return GebietAusKacheln(New MercatorProjektion, Stufe, minX, MaxX, TmsZeile(MaxY, Stufe), TmsZeile(MinY, Stufe))
        End Using
      Catch
        Return RechteckLatLng.Leer
      End Try
    End Function

    ''' <summary>
    ''' Erzeugt eine Kennung aus dem MD5-Hash des klein geschriebenen Namens.
    ''' </summary>
    ''' <param name="Name">Name wie <c>OpenStreetMap.de</c>.</param>
    ''' <returns>Kennung zu dem Namen.</returns>
    Private Shared Function KennungAusName(Name As String) As Guid
      Try
        ' Trimmed and lower-cased so names differing only in case or surrounding blanks give the
        ' same identity.
        Dim Wert As String = Name.Trim.ToLowerInvariant
        If Wert = "" Then Return Guid.Empty
        Using Streuung As MD5 = MD5.Create()
          ' The 16-byte MD5 digest exactly fills the 16-byte Guid constructor. The same name
          ' always gives the same Guid.
          Return New Guid(Streuung.ComputeHash(Encoding.UTF8.GetBytes(Wert)))
        End Using
      Catch
        Return Guid.Empty
      End Try
    End Function

    ''' <summary>
    ''' Einsetzen einer Kennung in ein datenbankbasiertes MBTile, sofern nicht schon vorhanden.
    ''' </summary>
    ''' <param name="Datei">Vollständiger Pfad zu dem MBTile.</param>
    ''' <param name="Kennung">Guid-Kennung.</param>
    Private Shared Sub MerkeKennung(Datei As String, Kennung As Guid)
      Try
        Dim Verbindung As DbConnection = Oeffne(Datei)
        If Verbindung Is Nothing Then Return
        Using Verbindung
          Verbindung.Open()
          Using Befehl As DbCommand = Verbindung.CreateCommand
            ' Only reached when no usable guid row was read. Errors such as a read-only file are
            ' swallowed, and the derived identity is still used for this session.
            Befehl.CommandText = "INSERT INTO metadata (name, value) VALUES ('guid', @Kennung)"
            Ergaenze(Befehl, "@Kennung", Kennung.ToString)
            Befehl.ExecuteNonQuery()
          End Using
        End Using
      Catch
      End Try
    End Sub

    ' DAS EIGENTLICHE PROVIDER-OBJEKT ---------------------------------------------------------------

    Private Sub New(Kennung As Guid, Name As String, Verzeichnis As String, Datei As String, MinZoom As Integer, MaxZoom As Integer)
      _Kennung = Kennung
      _Name = Name
      _Verzeichnis = Verzeichnis
      _Datei = Datei
      _MinZoom = MinZoom
      _MaxZoom = MaxZoom
    End Sub

    Public Overrides ReadOnly Property Kennung As Guid
      Get
        Return _Kennung
      End Get
    End Property
    Private ReadOnly _Kennung As Guid

    Public Overrides ReadOnly Property Name As String
      Get
        Return _Name
      End Get
    End Property
    Private ReadOnly _Name As String

    Public Overrides ReadOnly Property Projektion As Global.NORNERIO.Standard.WebTile.Projektion.Projektion
      Get
        Return _Projektion
      End Get
    End Property
    Private ReadOnly _Projektion As New MercatorProjektion

    Public Overrides ReadOnly Property MinZoom As Integer
      Get
        Return _MinZoom
      End Get
    End Property
    Private ReadOnly _MinZoom As Integer

    Public Overrides ReadOnly Property MaxZoom As Integer
      Get
        Return _MaxZoom
      End Get
    End Property
    Private ReadOnly _MaxZoom As Integer

    Public Overrides ReadOnly Property Gueltig As RechteckLatLng
      Get
        ' Leer means no coverage was worked out, so the base class value applies.
        If _Gueltig = RechteckLatLng.Leer Then Return MyBase.Gueltig
        Return _Gueltig
      End Get
    End Property
    Private _Gueltig As RechteckLatLng = RechteckLatLng.Leer

    ''' <summary>
    ''' Einhüllende der Kachelabdeckung in Grad.
    ''' </summary>
    ''' <param name="Projektion">Kachelrasterfunktion.</param>
    ''' <param name="Zoom">Zoomstufe.</param>
    ''' <param name="MinX">Westlichste Kachelnummer.</param>
    ''' <param name="MaxX">Östlichste.</param>
    ''' <param name="MinY">Nördlichste Kachelzeile.</param>
    ''' <param name="MaxY">Südlichste.</param>
    ''' <returns>Abdeckung.</returns>
    Private Shared Function GebietAusKacheln(Projektion As Global.NORNERIO.Standard.WebTile.Projektion.Projektion, Zoom As Integer, MinX As Long, MaxX As Long, MinY As Long, MaxY As Long) As RechteckLatLng
      Try
        ' Tile numbers are scaled to pixel coordinates by the tile width. With width 256, tiles 1
        ' to 2 span pixels 256 to 768, so MaxX + 1 gives the far edge of the last tile.
        Dim Kachelbreite As Long = Projektion.KachelGroesse.Breite
        Dim ObenLinks As PunktLatLng = Projektion.NachKoordinate(MinX * Kachelbreite, MinY * Kachelbreite, Zoom)
        Dim UntenRechts As PunktLatLng = Projektion.NachKoordinate((MaxX + 1) * Kachelbreite, (MaxY + 1) * Kachelbreite, Zoom)
        ' The first point is the top-left corner and the second the bottom-right, matching the
        ' west, north, east, south order used with AusKanten above.
        Return RechteckLatLng.AusKanten(ObenLinks.Lng, ObenLinks.Lat, UntenRechts.Lng, UntenRechts.Lat)
      Catch
        Return RechteckLatLng.Leer
      End Try
    End Function

    ''' <summary>
    ''' Wurzelverzeichnis des Verzeichnisbaums, falls so struktuiert.
    ''' </summary>
    Public ReadOnly Property Verzeichnis As String
      Get
        Return _Verzeichnis
      End Get
    End Property
    Private ReadOnly _Verzeichnis As String

    ''' <summary>
    ''' Bestandsdatei, falls so gewählt.
    ''' </summary>
    Public ReadOnly Property Datei As String
      Get
        Return _Datei
      End Get
    End Property
    Private ReadOnly _Datei As String

    Public Overrides Function KachelAnschrift(Kachel As KachelPunkt, Zoom As Integer) As String
      ' Tiles come from local storage through HoleKachel, so there is no address.
      Return ""
    End Function

    Public Overrides Function HoleKachel(Kachel As KachelPunkt, Zoom As Integer) As Byte()
      ' An einem Rechner macht mal Verzeichnis, mal Datei Sinn
      If _Verzeichnis.Trim <> "" Then
        Return AusBaum(Kachel, Zoom)
      ElseIf _Datei.Trim <> "" Then
        Return AusBestand(Kachel, Zoom)
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Holen als Datei aus einer WMTS-kompatiblen Verzeichnisstruktur.
    ''' </summary>
    ''' <param name="Kachel">Kachelort.</param>
    ''' <param name="Zoom">Zoomstufe.</param>
    ''' <returns>Kachelinhalte oder Nichts.</returns>
    Private Function AusBaum(Kachel As KachelPunkt, Zoom As Integer) As Byte()
      ' Builds the path zoom\column\row without an extension. Rows count from the top, as stored
      ' by the folder layout.
      Dim Rumpf As String = _Verzeichnis &
        Zoom.ToString(Globalization.CultureInfo.InvariantCulture) & "\" &
        Kachel.X.ToString(Globalization.CultureInfo.InvariantCulture) & "\" &
        Kachel.Y.ToString(Globalization.CultureInfo.InvariantCulture)
      ' The first existing file in Endungen order wins, so .png is taken before .jpg.
      For Each Endung In Endungen
        Dim Datei As String = Rumpf & Endung
        If Not File.Exists(Datei) Then Continue For
        ' Daten herausgeben
        Try
          Return File.ReadAllBytes(Datei)
        Catch
          ' A read failure returns Nothing without trying the remaining extensions.
          Return Nothing
        End Try
      Next
      ' Kein Treffer aus Endungen
      Return Nothing
    End Function

    Private ReadOnly _Sperre As New Object

    ''' <summary>
    ''' Erfragen aus einer SQLite-Datei im Format der MBTiles-Spezifikation 1.3.
    ''' </summary>
    ''' <param name="Kachel">Kachelort.</param>
    ''' <param name="Zoom">Zoomstufe.</param>
    ''' <returns>Kachelinhalte oder Nichts.</returns>
    Private Function AusBestand(Kachel As KachelPunkt, Zoom As Integer) As Byte()
      ' One connection is shared per provider. The lock serializes queries with each other and
      ' with Dispose.
      SyncLock _Sperre
        Try
          ' The connection is opened on the first tile request and stays open for later requests.
          If _Verbindung Is Nothing Then _Verbindung = Oeffne(_Datei)
          If _Verbindung Is Nothing Then Return Nothing
          If _Verbindung.State = ConnectionState.Closed Then _Verbindung.Open()
          ' MBTiles zählt die Zeilen von unten - Koordinate Y muß umgerechnet werden!
          Using Befehl As DbCommand = _Verbindung.CreateCommand
            Befehl.CommandText = "SELECT tile_data FROM tiles WHERE zoom_level=@Zoom AND tile_column=@X AND tile_row=@Y"
            Ergaenze(Befehl, "@Zoom", Zoom)
            Ergaenze(Befehl, "@X", Kachel.X)
            Ergaenze(Befehl, "@Y", TmsZeile(Kachel.Y, Zoom))
            ' A missing tile gives Nothing, and so does a value that is not a byte array.
            Return TryCast(Befehl.ExecuteScalar, Byte())
          End Using
        Catch
          ' Any error drops the connection, so the next request opens a fresh one.
          Schliesse()
          Return Nothing
        End Try
      End SyncLock
    End Function

    ''' <summary>
    ''' Offene Verbindung zu der SQLite-File.
    ''' </summary>
    Private _Verbindung As DbConnection

    ''' <summary>
    ''' Sanftes Beenden der Verbindung zu der Datenbank.
    ''' </summary>
    Private Sub Schliesse()
      If _Verbindung Is Nothing Then Exit Sub
      Try
        If _Verbindung.State <> ConnectionState.Closed Then _Verbindung.Close()
        _Verbindung.Dispose()
      Catch
      End Try
      ' Reset to Nothing so AusBestand reopens the connection on the next call.
      _Verbindung = Nothing
    End Sub

    ''' <summary>
    ''' WMTS/XYZ-Kacheln werden oben links mit [0, 0] aufgezählt, MBTiles (im TMS-Modus) hat die Kachel [0, 0] aber unten links.
    ''' </summary>
    ''' <param name="Y">Kachelzeile in meinem Modus (oben 0).</param>
    ''' <param name="Zoom">Zoomstufe.</param>
    ''' <returns>Entsprechende Zeile in MBTiles (unten 0).</returns>
    ''' <remarks> WMTS/XYZ: [0,0] oben links, [1,0] rechts davon
    ''' MBTiles/TMS: [0,0] unten links, [0,1] darüber
    ''' </remarks>
    Friend Shared Function TmsZeile(Y As Long, Zoom As Integer) As Long
      ' At zoom 3 there are 8 rows, so Y 0 becomes 7 and Y 7 becomes 0. The function is its own
      ' inverse and serves both directions.
      Return CLng(Math.Pow(2, Zoom)) - 1 - Y
    End Function

    Private Shared Sub Ergaenze(Befehl As DbCommand, Name As String, Wert As Object)
      Dim Parameter As DbParameter = Befehl.CreateParameter
      Parameter.ParameterName = Name
      Parameter.Value = Wert
      Befehl.Parameters.Add(Parameter)
    End Sub

    ''' <summary>
    ''' Bei Verfassen der Klasse und Ausleieferung an den Anwender jeweils auf neueste Version achten:
    ''' <see href="https://www.nuget.org/packages/System.Data.SQLite/">System.Data.SQLite</see>
    ''' </summary>
    ''' <param name="Datei">Vollständiger Pfad zu eine SQLite-Tilebasis.</param>
    ''' <returns>Noch nicht geöffnete Datenbankverbindung oder Nichts.</returns>
    Private Shared Function Oeffne(Datei As String) As DbConnection
      Dim Treiber As Type = Nothing
      ' Loaded by assembly-qualified name without throwing, so a missing assembly makes every
      ' database source return Nothing instead of raising an exception.
      Treiber = Type.GetType(TreiberName, False, False)
      If Treiber Is Nothing Then Return Nothing
      If Not GetType(DbConnection).IsAssignableFrom(Treiber) Then Return Nothing
      Dim Zeichenkette As String = "Data Source=" & Datei & ";Version=3;"
      Try
        Return TryCast(Activator.CreateInstance(Treiber, {Zeichenkette}), DbConnection)
      Catch
        Return Nothing
      End Try
    End Function

    Private Shared Function AlsText(Verbindung As DbConnection, Abfrage As String) As String
      Using Befehl As DbCommand = Verbindung.CreateCommand
        Befehl.CommandText = Abfrage
        Dim Wert As Object = Befehl.ExecuteScalar
        ' A NULL value and an empty result both become "", which callers treat as absent or as a
        ' failed parse.
        If Wert Is Nothing OrElse Wert Is DBNull.Value Then Return ""
        Return Wert.ToString
      End Using
    End Function

    ' Die Anbieter von Kacheln in Bildpunkten sollen identifzierbar sein.
    ' Wenn möglich, wird dafür eine Kennung aus der Datei Metadata.xml genommen
    ' oder dort eingetragen.

    ''' <summary>
    ''' Nachschauen oder Eintragen der unveränderlichen Kennung eines Datenbestandsverzeichnisses.
    ''' </summary>
    ''' <param name="Verzeichnis">Wurzelverzeichnis mit <c>\</c>.</param>
    ''' <returns>Neue Kennung, falls keine in Metadata.xml angegeben.</returns>
    Private Shared Function KennungAusMetadaten(Verzeichnis As String) As Guid
      Dim Pfad As String = Verzeichnis & "Metadata.xml"
      Dim Ergebnis As Guid = Guid.Empty
      If File.Exists(Pfad) Then
        ' An empty Guid in the file counts as absent, and a new identity is derived.
        If Guid.TryParse(AusMetadaten(Pfad, "guid").Trim, Ergebnis) AndAlso Ergebnis <> Guid.Empty Then
          Return Ergebnis
        End If
      End If
      ' Kennung aus dem Verzeichnisnamen: - letzen Ordnernamen extrahieren
      Dim Name As String = Path.GetFileName(Verzeichnis.TrimEnd({"\"c, "/"c}))
      Dim Kennung As Guid = KennungAusName(Name)
      If Kennung = Guid.Empty Then Return Guid.Empty
      ' Stored so the identity survives a later rename of the folder.
      MerkeKennungInMetadaten(Pfad, Kennung)
      Return Kennung
    End Function

    ''' <summary>
    ''' Schreiben des Guid-Eintrags in die Metadata.xml, die bei Bedarf angelegt wird.
    ''' </summary>
    ''' <param name="Pfad">Vollständiger Pfad zu der Datei .</param>
    ''' <param name="Kennung">Wert.</param>
    Private Shared Sub MerkeKennungInMetadaten(Pfad As String, Kennung As Guid)
      Try
        Dim Dokument As New XmlDocument
        If File.Exists(Pfad) Then
          Dokument.Load(Pfad)
          ' An existing file with a different root element is left untouched. The identity is
          ' still returned but not stored.
          If Dokument.SelectSingleNode("/data") Is Nothing Then Return
        Else
          Dokument.AppendChild(Dokument.CreateXmlDeclaration("1.0", "UTF-8", Nothing))
          Dokument.AppendChild(Dokument.CreateElement("data"))
        End If
        Dim WurzelKnoten As XmlNode = Dokument.SelectSingleNode("/data")
        Dim KennungKnoten As XmlNode = WurzelKnoten.SelectSingleNode("guid")
        If KennungKnoten Is Nothing Then
          KennungKnoten = Dokument.CreateElement("guid")
          WurzelKnoten.AppendChild(KennungKnoten)
        End If
        KennungKnoten.InnerText = Kennung.ToString
        Dokument.Save(Pfad)
      Catch
      End Try
    End Sub

    ''' <summary>
    ''' Erfragt einen einzelnen Wert aus einer Datei, die der Spezifikation [MBTiles 1.3] entspricht.
    ''' </summary>
    ''' <param name="Pfad">Vollständiger Pfad zu der Metadata.xml-Datei.</param>
    ''' <param name="Name">Element unterhalb der Wurzel, dessen Inhalt geliefert wird, als String.</param>
    ''' <returns>Inhalt oder Nichts.</returns>
    Private Shared Function AusMetadaten(Pfad As String, Name As String) As String
      If Not File.Exists(Pfad) Then Return ""
      Try
        Dim XmlInhalt As New XmlDocument
        XmlInhalt.Load(Pfad)
        ' Name becomes part of the XPath; callers only pass fixed element names.
        Dim Knoten As XmlNode = XmlInhalt.SelectSingleNode("/data/" & Name)
        If Knoten Is Nothing Then Return ""
        Return Knoten.InnerText
      Catch
        Return ""
      End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
      ' Takes the same lock as AusBestand, so the connection is never closed in the middle of a
      ' query.
      SyncLock _Sperre
        Schliesse()
      End SyncLock
    End Sub

  End Class

End Namespace
