Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Projektion

''' <summary>
''' Koordinatensysteme aus Proj4-Angaben und die Kachelprojektionen.
''' </summary>
Public Class ProjektionTests

    ''' <summary>
    ''' Rechnet 52,5° N bei der gegebenen Länge hin und zurück und vergleicht mit den Werten von PROJ.
    ''' </summary>
    <Theory>
    <InlineData("+proj=utm +zone=32 +ellps=GRS80", 9.0, 500000.0, 5816652.0063)>
    <InlineData("+proj=lcc +lat_1=48 +lat_2=54 +lat_0=51 +lon_0=10 +ellps=GRS80", 13.4, 230573.4804, 172003.6332)>
    <InlineData("+proj=laea +lat_0=52 +lon_0=10 +x_0=4321000 +y_0=3210000 +ellps=GRS80", 13.4, 4551801.9733, 3271028.9832)>
    <InlineData("+proj=cass +lat_0=52.4 +lon_0=13.6 +ellps=bessel", 13.4, -13580.368, 11145.1155)>
    <InlineData("+proj=cea +lat_ts=30 +ellps=WGS84", 13.4, 1292916.1554, 5815296.9298)>
    <InlineData("+proj=tmerc +lon_0=12 +k=1 +x_0=4500000 +ellps=bessel +towgs84=598.1,73.7,418.2,0.202,0.045,-2.455,6.7", 13.4, 4595175.4885, 5819460.4022)>
    Public Sub Proj4GleichtPROJ(Angabe As String, Laenge As Double, Ost As Double, Nord As Double)
        Dim System As Bezugssystem = Bezugssystem.AusProj4(Angabe)
        Dim X As Double, Y As Double
        ' AusWgs84 takes latitude first, then longitude, and hands back easting and northing
        ' through its ByRef arguments. In the UTM zone 32 row, 9° is the zone's central meridian,
        ' so the easting lands exactly on the 500000 false easting.
        System.AusWgs84(52.5, Laenge, X, Y)
        Assert.Equal(Ost, X, 0.001)
        Assert.Equal(Nord, Y, 0.001)
        Dim Lat As Double, Lng As Double
        ' The inverse call is fed the computed X and Y. It must return 52.5° and the input
        ' longitude to within 1e-8 degrees, so forward and inverse formulas have to agree for
        ' every row, including the one with a seven-value towgs84 shift.
        System.NachWgs84(X, Y, Lat, Lng)
        Assert.Equal(52.5, Lat, 0.00000001)
        Assert.Equal(Laenge, Lng, 0.00000001)
    End Sub

    <Fact>
    Public Sub RechneZwischenZweiSystemen()
        Dim Utm As Bezugssystem = Bezugssystem.AusProj4("+proj=utm +zone=33 +ellps=GRS80")
        Dim Gk As Bezugssystem = Bezugssystem.AusProj4("+proj=tmerc +lon_0=12 +k=1 +x_0=4500000 +ellps=bessel +towgs84=598.1,73.7,418.2,0.202,0.045,-2.455,6.7")
        Dim Ost As Double, Nord As Double, ZielOst As Double, ZielNord As Double
        ' Both expected values come from projecting one WGS84 point straight into each system, so
        ' the check does not rely on fixed numbers.
        Utm.AusWgs84(52.5, 13.4, Ost, Nord)
        Gk.AusWgs84(52.5, 13.4, ZielOst, ZielNord)
        ' Rechne overwrites Ost and Nord in place with Gk coordinates and reports success with
        ' True. The result must match the direct Gk projection to the millimetre.
        Assert.True(Bezugssystem.Rechne(Ost, Nord, Utm, Gk))
        Assert.Equal(ZielOst, Ost, 0.001)
        Assert.Equal(ZielNord, Nord, 0.001)
        ' Ohne Ziel bleibt alles beim Alten
        Assert.False(Bezugssystem.Rechne(Ost, Nord, Utm, Nothing))
        ' Ost still holds the value converted above after the False return, so a missing target
        ' leaves the inputs untouched.
        Assert.Equal(ZielOst, Ost, 0.001)
    End Sub

    <Fact>
    Public Sub DeckungsgleicheSysteme()
        Dim Laea As Bezugssystem = Bezugssystem.AusProj4("+proj=laea +lat_0=52 +lon_0=10 +ellps=GRS80")
        ' GRS80 written as a named ellipsoid and as explicit a and rf values counts as the same
        ' system, so the comparison works on the resulting parameters, not on the Proj4 text.
        Assert.True(Laea.IstDeckungsgleich(Bezugssystem.AusProj4("+proj=laea +lat_0=52 +lon_0=10 +a=6378137 +rf=298.257222101")))
        ' Another central meridian is enough to make the systems differ.
        Assert.False(Laea.IstDeckungsgleich(Bezugssystem.AusProj4("+proj=laea +lat_0=52 +lon_0=11 +ellps=GRS80")))
        ' An added towgs84 shift, even one of only three values, also breaks equality.
        Assert.False(Laea.IstDeckungsgleich(Bezugssystem.AusProj4("+proj=laea +lat_0=52 +lon_0=10 +ellps=GRS80 +towgs84=1,0,0")))
        ' Two UTM zones on the same ellipsoid are not the same system.
        Assert.False(Bezugssystem.AusProj4("+proj=utm +zone=33 +ellps=GRS80").IstDeckungsgleich(Bezugssystem.AusProj4("+proj=utm +zone=32 +ellps=GRS80")))
        ' Nothing gives False rather than an exception.
        Assert.False(Laea.IstDeckungsgleich(Nothing))
    End Sub

    <Fact>
    Public Sub UnbrauchbareAngabenWerdenAbgewiesen()
        ' Abbildung
        Assert.Throws(Of Proj4Ausnahme)(Function() Bezugssystem.AusProj4(" "))
        ' Without a +proj entry there is no projection to build, so the parse fails even with a
        ' valid ellipsoid.
        Assert.Throws(Of Proj4Ausnahme)(Function() Bezugssystem.AusProj4("+ellps=GRS80"))
        ' An unsupported projection name makes AusProj4 throw, while AusProj4OderNichts returns
        ' Nothing for it further down.
        Assert.Throws(Of Proj4Ausnahme)(Function() Bezugssystem.AusProj4("+proj=robin +ellps=GRS80"))
        ' UTM without a zone fails.
        Assert.Throws(Of Proj4Ausnahme)(Function() Bezugssystem.AusProj4("+proj=utm +ellps=GRS80"))
        ' Zone 61 fails because it lies beyond the 60 zones UTM defines.
        Assert.Throws(Of Proj4Ausnahme)(Function() Bezugssystem.AusProj4("+proj=utm +zone=61 +ellps=GRS80"))
        ' A tmerc with lat_0 set is refused.
        Assert.Throws(Of Proj4Ausnahme)(Function() Bezugssystem.AusProj4("+proj=tmerc +lat_0=10 +ellps=GRS80"))
        ' An ellipsoidal merc is refused, whereas the spherical merc further down, with a equal to
        ' b, is accepted.
        Assert.Throws(Of Proj4Ausnahme)(Function() Bezugssystem.AusProj4("+proj=merc +ellps=WGS84"))
        ' Standard parallels at +30 and -30 sit symmetric about the equator, where a Lambert conic
        ' has no usable cone.
        Assert.Throws(Of Proj4Ausnahme)(Function() Bezugssystem.AusProj4("+proj=lcc +lat_1=30 +lat_2=-30 +ellps=GRS80"))
        ' Ellipsoid
        Assert.Throws(Of Proj4Ausnahme)(Function() Bezugssystem.AusProj4("+proj=longlat"))
        ' A longlat with no ellipsoid at all fails, and so does one with a negative semi-major
        ' axis.
        Assert.Throws(Of Proj4Ausnahme)(Function() Bezugssystem.AusProj4("+proj=longlat +a=-1"))
        ' Datumswechsel
        Assert.Throws(Of Proj4Ausnahme)(Function() Bezugssystem.AusProj4("+proj=longlat +ellps=GRS80 +towgs84=1,2"))
        ' Two towgs84 values are too few, since the three- and seven-value forms used elsewhere in
        ' this class parse. A non-numeric entry fails as well.
        Assert.Throws(Of Proj4Ausnahme)(Function() Bezugssystem.AusProj4("+proj=longlat +ellps=GRS80 +towgs84=1,x,3"))
        ' Einheit
        Assert.Throws(Of Proj4Ausnahme)(Function() Bezugssystem.AusProj4("+proj=utm +zone=32 +ellps=GRS80 +units=ft"))
        ' A projected system rejects feet, and a geographic system rejects +units=m.
        Assert.Throws(Of Proj4Ausnahme)(Function() Bezugssystem.AusProj4("+proj=longlat +ellps=GRS80 +units=m"))

        Assert.Null(Bezugssystem.AusProj4OderNichts("+proj=robin"))
        ' The spherical merc parses and gives a projected, non-geographic system.
        Dim Kugel As Bezugssystem = Bezugssystem.AusProj4OderNichts("+proj=merc +a=6378137 +b=6378137 +units=m")
        Assert.NotNull(Kugel)
        Assert.False(Kugel.IstGeographisch)
        Dim Grad As Bezugssystem = Bezugssystem.AusProj4("+proj=longlat +datum=WGS84 +towgs84=0,0,0 +units=d")
        Assert.True(Grad.IstGeographisch)
        ' An all-zero towgs84 shift counts as no datum shift at all. A named datum on its own, as
        ' in the next line, does bring one.
        Assert.False(Grad.HatDatumswechsel)
        Assert.True(Bezugssystem.AusProj4("+proj=longlat +datum=potsdam").HatDatumswechsel)
    End Sub

    <Fact>
    Public Sub MercatorProjektionRechnetBildpunkteUndKacheln()
        Dim Mercator As MercatorProjektion = MercatorProjektion.Instanz
        ' At zoom 1 the world is 512 pixels square, two 256-pixel tiles each way, so lat 0, lng 0
        ' maps to the centre 256,256.
        Assert.Equal(New KachelPunkt(256, 256), Mercator.NachBildpunkt(0, 0, 1))
        ' Jenseits der Grenzbreite bleibt der Punkt am Rand
        Assert.Equal(New KachelPunkt(512, 0), Mercator.NachBildpunkt(89, 180, 1))
        ' Pixel 137*256, 85*256 is the top-left corner of tile 137,85 at zoom 8. Its longitude is
        ' 137/256*360-180 = 12.65625.
        Dim Punkt As PunktLatLng = Mercator.NachKoordinate(137 * 256, 85 * 256, 8)
        Assert.Equal(51.6180165, Punkt.Lat, 0.0000001)
        Assert.Equal(12.65625, Punkt.Lng, 0.0000001)
        ' The point 51.05, 13.74 lies south of that corner's 51.618° and west of the next column
        ' at 14.0625°, so it falls in tile 137,85.
        Assert.Equal(New KachelPunkt(137, 85), Mercator.NachKachel(Mercator.NachBildpunkt(51.05, 13.74, 8)))
        ' NachKachel floors rather than truncating: pixel x -1 gives column -1, and y 5 gives row
        ' 0.
        Assert.Equal(New KachelPunkt(-1, 0), Mercator.NachKachel(New KachelPunkt(-1, 5)))
        ' Zoom 3 has 2^3 = 8 tiles along each axis.
        Assert.Equal(New KachelGroesse(8, 8), Mercator.KachelRaster(3))
        ' AusKanten takes left, top, right and bottom, so the box spans lng 0 to 10 and lat 0 to
        ' 10. At zoom 5 each column is 11.25° wide, so only column 16 is touched. Lat 10 falls in
        ' row 15, and lat 0 lies exactly on the line between rows 15 and 16, which yields both
        ' rows.
        Dim Liste = Mercator.Kachelliste(RechteckLatLng.AusKanten(0, 10, 10, 0), 5)
        Assert.Equal({New KachelPunkt(16, 15), New KachelPunkt(16, 16)}, Liste)
        ' Der ganze gültige Bereich auf Stufe 0 ist eine Kachel, ohne Spalte und Zeile dahinter
        Assert.Equal({New KachelPunkt(0, 0)}, Mercator.Kachelliste(Mercator.Gueltig, 0))
    End Sub

    <Fact>
    Public Sub WmtsProjektionRechnetMitIhrenTabellen()
        Dim Bkg As WmtsProjektion = FesteKachelraster.BkgTopPlusOpen
        ' The level-0 resolution is metres per pixel: the Web Mercator world width of
        ' 2*20037508.34 m divided by 256 gives about 156543.03.
        Assert.Equal(156543.0339, Bkg.Aufloesung(0), 0.0001)
        Dim Links, Unten, Rechts, Oben As Double
        ' MeterRechteck returns the edges of tile 1,0 at level 1 through ByRef arguments. With two
        ' tiles per axis this is the north-east quarter, running from 0 to the half-width
        ' 20037508.34 m in both directions.
        Bkg.MeterRechteck(New KachelPunkt(1, 0), 1, Links, Unten, Rechts, Oben)
        Assert.Equal(0, Links, 0.01)
        Assert.Equal(20037508.3428, Rechts, 0.01)
        Assert.Equal(20037508.3428, Oben, 0.01)
        Assert.Equal(0, Unten, 0.01)
        ' At level 1 this grid gives the same pixels as MercatorProjektion.
        Assert.Equal(New KachelPunkt(256, 256), Bkg.NachBildpunkt(0, 0, 1))
        ' Pixel 256,0 is the top middle of the level-1 image, so its latitude is the Web Mercator
        ' limit of about 85.0511°.
        Dim Punkt As PunktLatLng = Bkg.NachKoordinate(256, 0, 1)
        Assert.Equal(0, Punkt.Lng, 0.000001)
        Assert.Equal(85.0511287798, Punkt.Lat, 0.000001)
        ' Stufen jenseits der Tabellen nehmen die letzte Stufe, negative liefern nichts
        Assert.Equal(Bkg.Aufloesung(18), Bkg.Aufloesung(21))
        ' 262144 = 2^18 tiles per axis is the grid of level 18, which confirms that level 21 is
        ' served as level 18.
        Assert.Equal(New KachelGroesse(262144, 262144), Bkg.KachelRaster(21))
        ' A negative level yields the marker point -10000,-10000 instead of throwing.
        Assert.Equal(New KachelPunkt(-10000, -10000), Bkg.NachBildpunkt(0, 0, -1))
        Assert.Equal(PunktLatLng.Leer, Bkg.NachKoordinate(1, 1, -1))
        Assert.Equal(KachelGroesse.Leer, Bkg.KachelRaster(-1))

        ' Ein Gradnetz aus Proj4
        Dim Grad As WmtsProjektion = WmtsProjektion.AusProj4("+proj=longlat +ellps=WGS84", -180, 90,
                                                             {279541132.014, 139770566.007}, {New KachelGroesse(2, 1), New KachelGroesse(4, 2)},
                                                             RechteckLatLng.AusKanten(-180, 90, 180, -90))
        ' The grid is built from origin -180, 90, two levels and their tile counts (2x1, then
        ' 4x2), and it keeps the Proj4 text it was given.
        Assert.True(Grad.IstGradnetz)
        Assert.Equal("+proj=longlat +ellps=WGS84", Grad.Proj4)
        ' The expected 0.703125 equals 360/512: two 256-pixel tiles span the full 360° at level 0.
        Assert.Equal(0.703125, Grad.Aufloesung(0), 0.000001)
        ' Lng 0 is 180° east of the origin, 180/0.703125 = 256 pixels, and lat 0 is 90° below it,
        ' 128 pixels.
        Assert.Equal(New KachelPunkt(256, 128), Grad.NachBildpunkt(0, 0, 0))
        ' At level 1 each of the four columns spans 90°, so lng 100 (280° from -180) falls in
        ' column 3 and lat 10 falls in the northern row 0.
        Assert.Equal(New KachelPunkt(3, 0), Grad.NachKachel(Grad.NachBildpunkt(10, 100, 1)))
    End Sub

    <Fact>
    Public Sub UtmUndGaussKrueger()
        Dim Ost As Double, Nord As Double, Lat As Double, Lng As Double
        ' Utm(32) puts 9° on the 500000 false easting.
        QuerachsenMercator.Utm(32).NachMeter(52.5, 9.0, Ost, Nord)
        Assert.Equal(500000.0, Ost, 0.001)
        Assert.Equal(5816652.0063, Nord, 0.001)
        Dim Gk4 As QuerachsenMercator = QuerachsenMercator.GaussKrueger(4)
        Gk4.NachMeter(52.5, 12.0, Ost, Nord)
        ' GaussKrueger(4) maps 12° onto the 4500000 easting.
        Assert.Equal(4500000.0, Ost, 0.001)
        Gk4.NachMeter(52.5, 13.4, Ost, Nord)
        ' NachGrad inverts NachMeter for a point 1.4° off the central meridian, back to within
        ' 1e-8 degrees.
        Gk4.NachGrad(Ost, Nord, Lat, Lng)
        Assert.Equal(52.5, Lat, 0.00000001)
        Assert.Equal(13.4, Lng, 0.00000001)
    End Sub

End Class
