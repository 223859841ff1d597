' Turns Proj4-style parameter strings into coordinate reference systems and converts metre
' coordinates between them through WGS84 latitude and longitude. Proj4Leser splits the string into
' key/value pairs and derives from them a projection, an optional datum shift and an ellipsoid,
' which Bezugssystem.AusProj4 combines. Conversion runs projection to geographic to datum shift on
' the way to WGS84, and the reverse on the way back. FesteKachelraster lazily builds a fixed tile
' matrix set, and the Kacheln namespace fetches tile images over HTTP with retries and maps
' service GUIDs to stable integers.
Namespace Projektion


    ''' <summary>
    ''' Immutable once built, because every field is ReadOnly and the only constructor is private,
    ''' so instances come from AusProj4 or AusProj4OderNichts.
    ''' </summary>
    Public NotInheritable Class Bezugssystem

        Private ReadOnly _Abbildung As Meterabbildung
        Private ReadOnly _Wechsel As Datumswechsel
        Private ReadOnly _Ellipsoid As Ellipsoid
        Private ReadOnly _Angabe As String

        ''' <summary>
        ''' Latitude/longitude pairs in degrees, read as Probe(0) = latitude and Probe(1) =
        ''' longitude, used only by IstDeckungsgleich as round-trip test points.
        ''' </summary>
        Private Shared ReadOnly _Proben As Double()() =
        {
            New Double() {52.5, 13.4},
            New Double() {47.5, 7.6},
            New Double() {54.8, 8.4},
            New Double() {51.2, 15.0},
            New Double() {49.0, 11.0}
        }

        Private Sub New(Abbildung As Meterabbildung, Wechsel As Datumswechsel, Koerper As Ellipsoid, Angabe As String)
            _Abbildung = Abbildung
            _Wechsel = Wechsel
            _Ellipsoid = Koerper
            _Angabe = Angabe
        End Sub

        Public Shared Function AusProj4(Angabe As String) As Bezugssystem
            ' Rejects null and whitespace-only input before parsing, so an empty string fails with
            ' a clear message instead of the reader's "+proj missing" error.
            If Angabe Is Nothing OrElse Angabe.Trim() = "" Then Throw New Proj4Ausnahme("Es wurde keine Proj4-Angabe übergeben.", "")
            Dim Leser = New Proj4Leser(Angabe)
            ' AlsAbbildung runs first and checks units and projection type before the datum and
            ' ellipsoid are read; any of the three may throw Proj4Ausnahme, and the original
            ' untrimmed string is kept for Angabe and ToString.
            Return New Bezugssystem(Leser.AlsAbbildung(), Leser.AlsDatumswechsel(), Leser.AlsEllipsoid(), Angabe)
        End Function

        ''' <summary>
        ''' Only Proj4Ausnahme is turned into Nothing; other exceptions from parsing still
        ''' propagate.
        ''' </summary>
        Public Shared Function AusProj4OderNichts(Angabe As String) As Bezugssystem
            Try
                Return AusProj4(Angabe)
            Catch K As Proj4Ausnahme
                Return Nothing
            End Try
        End Function

        Public ReadOnly Property Angabe As String
            Get
                Return _Angabe
            End Get
        End Property

        Public ReadOnly Property Koerper As Ellipsoid
            Get
                Return _Ellipsoid
            End Get
        End Property

        Public ReadOnly Property IstGeographisch As Boolean
            Get
                ' True exactly when the reader chose the pass-through projection, which happens
                ' for +proj=longlat.
                Return TypeOf _Abbildung Is GradDurchreichung
            End Get
        End Property

        Public ReadOnly Property HatDatumswechsel As Boolean
            Get
                Return _Wechsel IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' First unprojects to geographic coordinates on the system's own ellipsoid; only when a
        ''' datum shift exists are those values moved onto WGS84, otherwise they are returned
        ''' unchanged as WGS84.
        ''' </summary>
        Public Sub NachWgs84(Ost As Double, Nord As Double, ByRef Lat As Double, ByRef Lng As Double)
            Dim B As Double, L As Double
            _Abbildung.NachGrad(Ost, Nord, B, L)
            If _Wechsel Is Nothing Then
                Lat = B : Lng = L
            Else
                _Wechsel.RechneZurueck(B, L, _Ellipsoid, Ellipsoid.Wgs84, Lat, Lng)
            End If
        End Sub

        Public Sub AusWgs84(Lat As Double, Lng As Double, ByRef Ost As Double, ByRef Nord As Double)
            Dim B As Double = Lat, L As Double = Lng
            ' B and L start as the WGS84 input so that, without a shift, the projection works on
            ' them directly.
            If _Wechsel IsNot Nothing Then _Wechsel.Rechne(Lat, Lng, Ellipsoid.Wgs84, _Ellipsoid, B, L)
            _Abbildung.NachMeter(B, L, Ost, Nord)
        End Sub

        ''' <summary>
        ''' Converts in place through WGS84 as the common intermediate; Ost and Nord are overwritten
        ''' only when both legs produce non-NaN values, so on False the caller keeps its original
        ''' coordinates.
        ''' </summary>
        Public Shared Function Rechne(ByRef Ost As Double, ByRef Nord As Double,
                                      Quelle As Bezugssystem, Ziel As Bezugssystem) As Boolean
            If Quelle Is Nothing OrElse Ziel Is Nothing Then Return False
            ' The same instance needs no arithmetic, so the coordinates are returned untouched and
            ' exactly, without round-trip rounding.
            If Quelle Is Ziel Then Return True
            Dim Lat As Double, Lng As Double, Neu As Double, Neu2 As Double
            Quelle.NachWgs84(Ost, Nord, Lat, Lng)
            If Double.IsNaN(Lat) OrElse Double.IsNaN(Lng) Then Return False
            Ziel.AusWgs84(Lat, Lng, Neu, Neu2)
            If Double.IsNaN(Neu) OrElse Double.IsNaN(Neu2) Then Return False
            Ost = Neu : Nord = Neu2
            Return True
        End Function

        ''' <summary>
        ''' Two systems count as equivalent when each sample point projected by this system and
        ''' unprojected by the other comes back within 1e-9 degrees in both latitude and longitude;
        ''' any NaN or exception counts as not equivalent.
        ''' </summary>
        Public Function IstDeckungsgleich(Anderes As Bezugssystem) As Boolean
            If Anderes Is Nothing Then Return False
            If Anderes Is Me Then Return True
            Try
                For Each Probe In _Proben
                    Dim Ost As Double, Nord As Double
                    ' Projects with this system and unprojects with the other, so the test is
                    ' one-directional: A.IstDeckungsgleich(B) checks A's forward against B's
                    ' inverse.
                    AusWgs84(Probe(0), Probe(1), Ost, Nord)
                    If Double.IsNaN(Ost) OrElse Double.IsNaN(Nord) Then Return False
                    Dim Lat As Double, Lng As Double
                    Anderes.NachWgs84(Ost, Nord, Lat, Lng)
                    If Double.IsNaN(Lat) OrElse Double.IsNaN(Lng) Then Return False
                    If Math.Abs(Lat - Probe(0)) > 0.000000001 Then Return False
                    If Math.Abs(Lng - Probe(1)) > 0.000000001 Then Return False
                Next
            Catch
                Return False
            End Try
            Return True
        End Function

        Public Overrides Function ToString() As String
            Return _Angabe
        End Function

    End Class


    ''' <summary>
    ''' Carries the offending parameter string alongside the message so callers can show which input
    ''' failed.
    ''' </summary>
    <Serializable>
    Public Class Proj4Ausnahme
        Inherits Exception
        Public ReadOnly Property Angabe As String
        Public Sub New(Meldung As String, Angabe As String)
            MyBase.New(Meldung)
            ' A null string is stored as an empty one, so Angabe is never Nothing.
            Me.Angabe = If(Angabe, "")
        End Sub
    End Class

    ''' <summary>
    ''' Parses the string once in the constructor into a case-insensitive key/value table; all later
    ''' methods read only that table and the trimmed original.
    ''' </summary>
    Public NotInheritable Class Proj4Leser

        Private ReadOnly _Angabe As String
        Private ReadOnly _Werte As Dictionary(Of String, String)

        Public Sub New(Angabe As String)
            _Angabe = (If(Angabe, "")).Trim()
            _Werte = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Splits on spaces, tabs and line breaks, so multi-line input works; for "+proj=utm
            ' +zone=32 +south" the table becomes proj=utm, zone=32 and south with an empty value.
            For Each Brocken In _Angabe.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim Mass As String = Brocken.Trim()
                ' Only one leading plus sign is removed, so "proj" and "+proj" give the same key.
                If Mass.StartsWith("+") Then Mass = Mass.Substring(1)
                If Mass = "" Then Continue For
                Dim Zeichen As Integer = Mass.IndexOf("="c)
                If Zeichen < 0 Then
                    ' Flags without "=" are stored with an empty value so Hat reports them while
                    ' Text returns "".
                    _Werte(Mass) = ""
                Else
                    ' Splits at the first "=" only, so "a=b=c" stores key "a" with value "b=c"; a
                    ' repeated key keeps its last value.
                    _Werte(Mass.Substring(0, Zeichen)) = Mass.Substring(Zeichen + 1)
                End If
            Next
        End Sub

        Public ReadOnly Property Angabe As String
            Get
                Return _Angabe
            End Get
        End Property

        Public ReadOnly Property Art As String
            Get
                ' Empty when +proj is missing, which AlsAbbildung treats as its own error case.
                Return Text("proj").ToLowerInvariant()
            End Get
        End Property

        Public Function Hat(Name As String) As Boolean
            Return _Werte.ContainsKey(Name)
        End Function

        ''' <summary>
        ''' Returns "" for a missing key as well as for a key present without a value; use Hat to
        ''' tell the two apart.
        ''' </summary>
        Public Function Text(Name As String) As String
            Dim Wert As String = ""
            If Not _Werte.TryGetValue(Name, Wert) Then Return ""
            Return If(Wert, "")
        End Function

        Public Function Zahl(Name As String, Standard As Double) As Double
            Dim T As String = Text(Name)
            If T = "" Then Return Standard
            Dim Ergebnis As Double
            ' Parsing uses the invariant culture, so "6.5" reads as 6.5 while "6,5" fails and
            ' yields Standard rather than an error.
            If Not Double.TryParse(T, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Ergebnis) Then Return Standard
            Return Ergebnis
        End Function

        ''' <summary>
        ''' Resolution order is a named ellps, then explicit +a with +b, +rf or +f, then a named
        ''' datum; an unrecognised ellps name falls through to the later checks rather than failing
        ''' at once.
        ''' </summary>
        Public Function AlsEllipsoid() As Ellipsoid
            Select Case Text("ellps").ToLowerInvariant()
                Case "wgs84" : Return Ellipsoid.Wgs84
                Case "grs80" : Return Ellipsoid.Grs80
                Case "bessel" : Return Ellipsoid.Bessel1841
                Case "krass" : Return Ellipsoid.Krassowsky1940
            End Select
            If Hat("a") Then
                Dim A As Double = Zahl("a", 0.0)
                If A <= 0.0 Then Throw New Proj4Ausnahme("Die grosse Halbachse +a ist unbrauchbar.", _Angabe)
                If Hat("b") Then
                    Dim bb As Double = Zahl("b", A)
                    If bb <= 0.0 Then Throw New Proj4Ausnahme("Die kleine Halbachse +b ist unbrauchbar.", _Angabe)
                    ' Flattening comes from the two semi-axes: a = 6378137 and b = 6356752.3142
                    ' give f = (6378137 - 6356752.3142) / 6378137, about 0.0033528.
                    Return New Ellipsoid(A, (A - bb) / A)
                End If
                ' An inverse flattening is converted to f, so +rf=298.257223563 gives f of about
                ' 0.00335281; with +a alone and no shape parameter the body is a sphere (f = 0).
                If Hat("rf") Then Return New Ellipsoid(A, 1.0 / Zahl("rf", 0.0))
                If Hat("f") Then Return New Ellipsoid(A, Zahl("f", 0.0))
                Return New Ellipsoid(A, 0.0)
            End If
            Select Case Text("datum").ToLowerInvariant()
                Case "wgs84" : Return Ellipsoid.Wgs84
                Case "potsdam" : Return Ellipsoid.Bessel1841
            End Select
            Throw New Proj4Ausnahme("Aus der Angabe geht kein bekanntes Ellipsoid hervor.", _Angabe)
        End Function

        ''' <summary>
        ''' Explicit +towgs84 takes precedence over the datum name; when neither applies the result
        ''' is Nothing, meaning the coordinates are already treated as WGS84.
        ''' </summary>
        Public Function AlsDatumswechsel() As Datumswechsel
            If Hat("towgs84") Then
                ' Splitting keeps empty entries, so "1,,3" has three pieces and the empty one
                ' fails parsing with an error.
                Dim Brocken = Text("towgs84").Split({","c}, StringSplitOptions.None)
                If Brocken.Length < 3 Then Throw New Proj4Ausnahme("+towgs84 nennt weniger als drei Werte.", _Angabe)
                ' Seven or more values use the first seven; three to six values use only the first
                ' three, so "1,2,3,4,5" becomes a three-parameter shift.
                Dim Anzahl As Integer = If(Brocken.Length >= 7, 7, 3)
                Dim Zahlen(Anzahl - 1) As Double
                For Stelle = 0 To Anzahl - 1
                    If Not Double.TryParse(Brocken(Stelle).Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Zahlen(Stelle)) Then
                        Throw New Proj4Ausnahme("+towgs84 enthält einen unlesbaren Wert.", _Angabe)
                    End If
                Next
                If Anzahl = 3 Then
                    ' An all-zero shift is reported as no shift, so HatDatumswechsel is False for
                    ' +towgs84=0,0,0 and conversions skip the datum step.
                    Return If(Zahlen(0) = 0.0 AndAlso Zahlen(1) = 0.0 AndAlso Zahlen(2) = 0.0, Nothing, New Datumswechsel(Zahlen(0), Zahlen(1), Zahlen(2)))
                End If
                Return If(Zahlen(0) = 0.0 AndAlso Zahlen(1) = 0.0 AndAlso Zahlen(2) = 0.0 AndAlso Zahlen(3) = 0.0 AndAlso
                          Zahlen(4) = 0.0 AndAlso Zahlen(5) = 0.0 AndAlso Zahlen(6) = 0.0, Nothing,
                          New Datumswechsel(Zahlen(0), Zahlen(1), Zahlen(2), Zahlen(3), Zahlen(4), Zahlen(5), Zahlen(6)))
            End If
            Select Case Text("datum").ToLowerInvariant()
                Case "potsdam" : Return Datumswechsel.Wgs84NachPotsdam
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Every supported projection reads its parameters with defaults of zero (or scale 1), and
        ''' combinations the calculation cannot honour are rejected with an exception rather than
        ''' ignored.
        ''' </summary>
        Public Function AlsAbbildung() As Meterabbildung
            ' Runs before the projection switch, so a bad +units fails even for an otherwise valid
            ' string.
            PruefeEinheit()
            Select Case Art
                Case "utm"
                    If Not Hat("zone") Then Throw New Proj4Ausnahme("Bei +proj=utm fehlt die Angabe +zone.", _Angabe)
                    ' An unreadable or missing zone value becomes 0 and is then rejected by the
                    ' range check below.
                    Dim Zone As Integer = CInt(Zahl("zone", 0.0))
                    If Zone < 1 OrElse Zone > 60 Then Throw New Proj4Ausnahme("Die UTM-Zone liegt ausserhalb von 1 bis 60.", _Angabe)
                    Dim Versatz As Double = If(Hat("south"), 10000000.0, 0.0)
                    ' The central meridian follows from the zone number: zone 32 gives 32 × 6 −
                    ' 183 = 9 degrees; +south adds a northing offset of 10,000,000 m, with a fixed
                    ' easting of 500,000 m and scale 0.9996.
                    Return New QuerachsenMercator(AlsEllipsoid(), 0.9996, Zone * 6.0 - 183.0, 500000.0, Versatz)
                Case "tmerc"
                    If Zahl("lat_0", 0.0) <> 0.0 Then Throw New Proj4Ausnahme("Bei +proj=tmerc wird +lat_0 ungleich null nicht geführt.", _Angabe)
                    ' +k_0 takes precedence over +k, and 1.0 is used when neither is given or
                    ' readable.
                    Return New QuerachsenMercator(AlsEllipsoid(), Zahl("k_0", Zahl("k", 1.0)), Zahl("lon_0", 0.0), Zahl("x_0", 0.0), Zahl("y_0", 0.0))
                Case "merc"
                    If Zahl("lat_ts", 0.0) <> 0.0 Then Throw New Proj4Ausnahme("Bei +proj=merc wird +lat_ts ungleich null nicht geführt.", _Angabe)
                    ' Offsets and a central meridian other than zero are refused because the
                    ' returned shared instance has no parameters.
                    If Zahl("lon_0", 0.0) <> 0.0 OrElse Zahl("x_0", 0.0) <> 0.0 OrElse Zahl("y_0", 0.0) <> 0.0 Then
                        Throw New Proj4Ausnahme("Bei +proj=merc wird ein Versatz nicht geführt.", _Angabe)
                    End If
                    Dim Ell As Ellipsoid = AlsEllipsoid()
                    ' Only the spherical form with the fixed radius and scale 1 is computed, so any
                    ' flattening, other radius or scale factor is rejected rather than silently
                    ' ignored.
                    If Ell.F <> 0.0 Then Throw New Proj4Ausnahme("Bei +proj=merc wird nur die Rechnung auf der Kugel geführt; die Angabe nennt ein abgeplattetes Ellipsoid.", _Angabe)
                    If Ell.A <> 6378137.0 OrElse Zahl("k_0", Zahl("k", 1.0)) <> 1.0 Then Throw New Proj4Ausnahme("Bei +proj=merc wird nur die Kugel mit 6378137 m Halbmesser und dem Massstab 1 geführt.", _Angabe)
                    Return WebMercatorMeter.Instanz
                Case "longlat"
                    If Zahl("lon_0", 0.0) <> 0.0 OrElse Zahl("x_0", 0.0) <> 0.0 OrElse Zahl("y_0", 0.0) <> 0.0 Then
                        Throw New Proj4Ausnahme("Bei +proj=longlat wird ein Versatz nicht geführt.", _Angabe)
                    End If
                    Return GradDurchreichung.Instanz
                Case "lcc"
                    Dim B1 As Double = Zahl("lat_1", 0.0)
                    ' With only +lat_1 given, the second standard parallel equals the first.
                    Dim B2 As Double = Zahl("lat_2", B1)
                    If Zahl("k_0", Zahl("k", 1.0)) <> 1.0 Then Throw New Proj4Ausnahme("Bei +proj=lcc wird ein Massstabsfaktor nicht geführt.", _Angabe)
                    Return New LambertKegel(AlsEllipsoid(), B1, B2, Zahl("lat_0", 0.0), Zahl("lon_0", 0.0), Zahl("x_0", 0.0), Zahl("y_0", 0.0))
                Case "laea"
                    Return New LambertAzimutal(AlsEllipsoid(), Zahl("lat_0", 0.0), Zahl("lon_0", 0.0), Zahl("x_0", 0.0), Zahl("y_0", 0.0))
                Case "cass"
                    Return New CassiniSoldner(AlsEllipsoid(), Zahl("lat_0", 0.0), Zahl("lon_0", 0.0), Zahl("x_0", 0.0), Zahl("y_0", 0.0))
                Case "cea"
                    ' A scale factor is accepted only when +lat_ts is also present; without
                    ' either, the standard parallel defaults to 0.
                    If Not Hat("lat_ts") AndAlso Zahl("k_0", Zahl("k", 1.0)) <> 1.0 Then
                        Throw New Proj4Ausnahme("Bei +proj=cea wird der längentreue Breitenkreis über +lat_ts erwartet, nicht über einen Massstabsfaktor.", _Angabe)
                    End If
                    Return New ZylinderFlaechentreu(AlsEllipsoid(), Zahl("lat_ts", 0.0), Zahl("lon_0", 0.0), Zahl("x_0", 0.0), Zahl("y_0", 0.0))
                Case ""
                    Throw New Proj4Ausnahme("Die Angabe nennt keine Abbildung (+proj fehlt).", _Angabe)
                Case Else
                    Throw New Proj4Ausnahme("Die Abbildung +proj=" & Art & " wird nicht geführt. Geführt werden utm, tmerc, merc, longlat, lcc, laea, cass und cea.", _Angabe)
            End Select
        End Function

        ''' <summary>
        ''' Missing +units is accepted; +proj=longlat accepts only degrees or d, and every other
        ''' projection accepts only m.
        ''' </summary>
        Private Sub PruefeEinheit()
            Dim Einheit As String = Text("units").ToLowerInvariant()
            If Einheit = "" Then Return
            ' Art is read here again, so the check depends on +proj even though the projection
            ' itself is built later.
            If Art = "longlat" Then
                If Einheit = "degrees" OrElse Einheit = "d" Then Return
                Throw New Proj4Ausnahme("Die Einheit +units=" & Einheit & " passt nicht zu +proj=longlat; dort wird in Grad gerechnet.", _Angabe)
            End If
            If Einheit = "m" Then Return
            Throw New Proj4Ausnahme("Die Einheit +units=" & Einheit & " wird nicht geführt; gerechnet wird in Metern.", _Angabe)
        End Sub

    End Class


    ''' <summary>
    ''' Holds predefined tile matrix sets, built on first access and then cached in a shared field.
    ''' </summary>
    Public NotInheritable Class FesteKachelraster

        Private Shared _BkgTopPlusOpen As WmtsProjektion

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property BkgTopPlusOpen As WmtsProjektion
            Get
                If _BkgTopPlusOpen Is Nothing Then
                    ' One value per zoom level, each half of the one before, parallel to Gitter by
                    ' index.
                    Dim Masse As Double() = {
                        559082264.029,
                        279541132.014,
                        139770566.007,
                        69885283.0036,
                        34942641.5018,
                        17471320.7509,
                        8735660.37545,
                        4367830.18772,
                        2183915.09386,
                        1091957.54693,
                        545978.773466,
                        272989.386733,
                        136494.693366,
                        68247.3466832,
                        34123.6733416,
                        17061.8366708,
                        8530.9183354,
                        4265.4591677,
                        2132.72958385
                    }
                    ' Tile counts per level, doubling on each side from 1×1 to 262144×262144,
                    ' matching Masse entry for entry.
                    Dim Gitter As Geometrie.KachelGroesse() = {
                        New Geometrie.KachelGroesse(1, 1),
                        New Geometrie.KachelGroesse(2, 2),
                        New Geometrie.KachelGroesse(4, 4),
                        New Geometrie.KachelGroesse(8, 8),
                        New Geometrie.KachelGroesse(16, 16),
                        New Geometrie.KachelGroesse(32, 32),
                        New Geometrie.KachelGroesse(64, 64),
                        New Geometrie.KachelGroesse(128, 128),
                        New Geometrie.KachelGroesse(256, 256),
                        New Geometrie.KachelGroesse(512, 512),
                        New Geometrie.KachelGroesse(1024, 1024),
                        New Geometrie.KachelGroesse(2048, 2048),
                        New Geometrie.KachelGroesse(4096, 4096),
                        New Geometrie.KachelGroesse(8192, 8192),
                        New Geometrie.KachelGroesse(16384, 16384),
                        New Geometrie.KachelGroesse(32768, 32768),
                        New Geometrie.KachelGroesse(65536, 65536),
                        New Geometrie.KachelGroesse(131072, 131072),
                        New Geometrie.KachelGroesse(262144, 262144)
                    }
                    ' Uses the shared spherical metre projection with no datum shift and the WGS84
                    ' ellipsoid, with a latitude/longitude bounding rectangle limited to ±180 and
                    ' ±85.0511287798 degrees and a tile size of 256.
                    _BkgTopPlusOpen = New WmtsProjektion(WebMercatorMeter.Instanz, Nothing, Ellipsoid.Wgs84, -20037508.3428, 20037508.3428, Masse, Gitter, Geometrie.RechteckLatLng.AusKanten(-180.0, 85.0511287798, 180.0, -85.0511287798), 256)
                End If
                Return _BkgTopPlusOpen
            End Get
        End Property

    End Class


End Namespace


Namespace Kacheln


    ''' <summary>
    ''' Downloads single tiles synchronously, with a per-request timeout, a fixed number of
    ''' attempts, and classification of failures into retryable and final.
    ''' </summary>
    Public NotInheritable Class KachelAbruf

        ''' <summary>
        ''' Total attempts per tile, not extra retries after the first.
        ''' </summary>
        Private Const Versuche As Integer = 2
        Friend Const Verbindungen As Integer = 12

        ''' <summary>
        ''' Milliseconds, passed to the cancellation source that bounds each single attempt.
        ''' </summary>
        Public Shared Property Zeitgrenze As Integer = 8000
        ''' <summary>
        ''' Sent as the User-Agent header on every request.
        ''' </summary>
        Public Shared Property Kennung As String = "MultiBaseCS"
        Public Shared Property Vermittlung As Net.IWebProxy = Nothing
        Public Shared Property Zertifikatspruefung As Func(Of String, Security.Cryptography.X509Certificates.X509Certificate2, Security.Cryptography.X509Certificates.X509Chain, Net.Security.SslPolicyErrors, Boolean) = Nothing

        Private Shared _ProtokollGeprueft As Boolean = False
        Private Shared ReadOnly _Sperre As New Object

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Double-checked flag: the first caller sets it under the lock, and later callers return
        ''' before taking the lock.
        ''' </summary>
        Friend Shared Sub StelleProtokollSicher()
            If _ProtokollGeprueft Then Return
            SyncLock _Sperre
                If _ProtokollGeprueft Then Return
                _ProtokollGeprueft = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns tile bytes or Nothing; Meldung carries a service message for non-image replies,
        ''' and Verweigert is True when an attempt ended in a final refusal, in which case no
        ''' further attempt is made.
        ''' </summary>
        Public Shared Function Hole(Anschrift As String, Optional Verweis As String = "", Optional Zugang As Zugangsdaten = Nothing, Optional ByRef Meldung As String = "", Optional ByRef Verweigert As Boolean = False) As Byte()
            Meldung = ""
            Verweigert = False
            If String.IsNullOrWhiteSpace(Anschrift) Then Return Nothing
            StelleProtokollSicher()
            ' Stops early on the first non-empty result; an empty body counts as a failure and is
            ' retried like a timeout or network error.
            For Versuch = 1 To Versuche
                Dim Endgueltig As Boolean = False
                Dim Ergebnis = HoleEinmal(Anschrift, Verweis, Zugang, Endgueltig, Meldung)
                If Ergebnis IsNot Nothing AndAlso Ergebnis.Length > 0 Then Return Ergebnis
                If Endgueltig Then
                    Verweigert = True
                    Return Nothing
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Endgueltig tells the caller that repeating the same request is pointless; every
        ''' exception, including a timeout through the cancellation token, returns Nothing with
        ''' Endgueltig still False so Hole retries.
        ''' </summary>
        Private Shared Function HoleEinmal(Anschrift As String, Verweis As String, Zugang As Zugangsdaten, ByRef Endgueltig As Boolean, ByRef Meldung As String) As Byte()
            Endgueltig = False
            Try
                Using Anfrage = New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, Anschrift)
                    Anfrage.Headers.TryAddWithoutValidation("User-Agent", Kennung)
                    ' The Referer header is added only when a non-blank value is given.
                    If Verweis.Trim() <> "" Then Anfrage.Headers.TryAddWithoutValidation("Referer", Verweis)
                    If Zugang IsNot Nothing Then Zugang.WeiseAus(Anfrage)
                    ' The token cancels after Zeitgrenze milliseconds, which bounds sending and
                    ' reading the whole response.
                    Using Grenze = New Threading.CancellationTokenSource(Zeitgrenze)
                        Using Antwort = Verbindung.Sende(Anfrage, Nothing, Grenze.Token)
                            If Not Antwort.IsSuccessStatusCode Then
                                Select Case Antwort.StatusCode
                                    ' Authorisation failures and missing or removed resources are
                                    ' final; other error codes such as server errors stay
                                    ' retryable.
                                    Case Net.HttpStatusCode.Unauthorized, Net.HttpStatusCode.Forbidden, Net.HttpStatusCode.NotFound, Net.HttpStatusCode.Gone
                                        Endgueltig = True
                                    Case Else

                                End Select
                                Return Nothing
                            End If
                            Dim Daten As Byte() = Antwort.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
                            Dim Inhaltstyp As String = ""
                            If Antwort.Content.Headers.ContentType IsNot Nothing Then Inhaltstyp = Antwort.Content.Headers.ContentType.ToString()
                            ' A response is taken as a tile when its content type is missing or
                            ' starts with image/.
                            If Not IstBild(Inhaltstyp) Then
                                ' Antworten von Netzdiensten sind oft als erfolgreiche Aufrufe markiert, obwohl es sich nicht um Kacheln handelt - 
                                ' etwa als XML-Meldung oder als HTML-Seite.
                                Meldung = AlsMeldung(Inhaltstyp, Daten)
                                Endgueltig = True

                                Return Nothing
                            End If
                            Return Daten
                        End Using
                    End Using
                End Using
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A missing or blank content type counts as an image, so services that send no header
        ''' still deliver tiles; the check ignores case and leading spaces.
        ''' </summary>
        Private Shared Function IstBild(Inhaltstyp As String) As Boolean
            If String.IsNullOrWhiteSpace(Inhaltstyp) Then Return True
            Return Inhaltstyp.TrimStart().StartsWith("image/", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Builds a one-line message from a non-image reply, decoding the body as UTF-8 and falling
        ''' back to a note on the content type when the body is empty.
        ''' </summary>
        Private Shared Function AlsMeldung(Inhaltstyp As String, Daten As Byte()) As String
            Dim Text As String = ""
            Try
                If Daten IsNot Nothing AndAlso Daten.Length > 0 Then Text = System.Text.Encoding.UTF8.GetString(Daten)
            Catch
                Text = ""
            End Try
            Text = Text.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
            ' Line breaks become spaces first, then runs of spaces collapse to one, so multi-line
            ' XML or HTML reads as a single line.
            Do While Text.Contains("  ")
                Text = Text.Replace("  ", " ")
            Loop
            ' Caps the excerpt at 600 characters and marks the cut with an ellipsis so long HTML
            ' pages do not flood the message.
            If Text.Length > 600 Then Text = Text.Substring(0, 600) & " …"

            If Text = "" Then Return "Der Dienst antwortete mit " & If(Inhaltstyp, "?") & ", aber ohne Inhalt."
            Return "Der Dienst antwortete mit " & If(Inhaltstyp, "?") & " statt eines Bildes: " & Text
        End Function

        ''' <summary>
        ''' Returns Nothing for empty or undecodable data instead of throwing.
        ''' </summary>
        Public Shared Function AlsBild(Daten As Byte()) As Drawing.Image
            If Daten Is Nothing OrElse Daten.Length = 0 Then Return Nothing
            Try
                ' The stream is not disposed here because an image built from a stream needs that
                ' stream for as long as the image is used.
                Dim Strom = New IO.MemoryStream(Daten)
                Return Drawing.Image.FromStream(Strom)
            Catch
                Return Nothing
            End Try
        End Function

    End Class


    ''' <summary>
    ''' Maps a service GUID to a non-negative integer that depends only on the GUID, caching each
    ''' result for later calls.
    ''' </summary>
    Public NotInheritable Class DienstNummer

        Private Shared ReadOnly _Bekannt As New Dictionary(Of Guid, Integer)
        Private Shared ReadOnly _Sperre As New Object

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The lock covers both lookup and insertion, so concurrent first calls for the same GUID
        ''' cannot both add it.
        ''' </summary>
        Public Shared Function Fuer(Dienst As Guid) As Integer
            SyncLock _Sperre
                Dim Zahl As Integer
                If _Bekannt.TryGetValue(Dienst, Zahl) Then Return Zahl
                Zahl = Berechne(Dienst)
                _Bekannt.Add(Dienst, Zahl)
                Return Zahl
            End SyncLock
        End Function

        Private Shared Function Berechne(Dienst As Guid) As Integer
            Using Streuung = Security.Cryptography.SHA1.Create()
                ' Takes the first four bytes of the SHA-1 digest of the GUID's bytes as a signed
                ' integer.
                Dim Wert As Integer = BitConverter.ToInt32(Streuung.ComputeHash(Dienst.ToByteArray()), 0)
                ' Math.Abs throws on Integer.MinValue because its positive counterpart does not
                ' fit, so that one value is mapped to Integer.MaxValue instead.
                If Wert = Integer.MinValue Then Return Integer.MaxValue
                Return Math.Abs(Wert)
            End Using
        End Function

    End Class


End Namespace
