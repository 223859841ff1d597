Imports NORNERIO.Standard.WebTile.Geometrie
Imports NORNERIO.Standard.WebTile.Projektion
Imports NORNERIO.Standard.WebTile.Provider
Imports NORNERIO.Standard.WebTile.Wms

''' <summary>
''' WMS-Fähigkeitsdokumente und die GetMap-Anschriften.
''' </summary>
Public Class WmsTests

    ''' <summary>
    ''' The 1.1.1 document has an unnamed root layer that carries SRS, bounding boxes, a style, a
    ''' ScaleHint and queryable="1". It has two named children, and the GetMap format is listed
    ''' twice.
    ''' </summary>
    Private Const Dokument111 As String =
        "<?xml version=""1.0""?><!DOCTYPE WMT_MS_Capabilities SYSTEM ""http://schemas.opengis.net/wms/1.1.1/capabilities_1_1_1.dtd"">" &
        "<WMT_MS_Capabilities version=""1.1.1""><Service><Title>Alt</Title><MaxWidth>2048</MaxWidth></Service><Capability>" &
        "<Request><GetMap><Format>image/png</Format><Format>image/png</Format>" &
        "<DCPType><HTTP><Get><OnlineResource xmlns:xlink=""http://www.w3.org/1999/xlink"" xlink:href=""http://alt.test/wms?""/></Get></HTTP></DCPType></GetMap></Request>" &
        "<Layer queryable=""1""><Title>Wurzel</Title><SRS>EPSG:4326 EPSG:31468</SRS>" &
        "<LatLonBoundingBox minx=""5"" miny=""47"" maxx=""15"" maxy=""55""/><BoundingBox SRS=""EPSG:31468"" minx=""1"" miny=""2"" maxx=""3"" maxy=""4""/>" &
        "<Style><Name>standard</Name><Title>Standard</Title></Style><ScaleHint min=""0.5"" max=""50""/>" &
        "<Layer><Name>kind</Name><Title>Kind</Title><SRS>EPSG:25832</SRS></Layer>" &
        "<Layer queryable=""0""><Name>eigen</Name><LatLonBoundingBox minx=""6"" miny=""48"" maxx=""7"" maxy=""49""/></Layer>" &
        "</Layer></Capability></WMT_MS_Capabilities>"

    ''' <summary>
    ''' The 1.3.0 document has a default namespace and two named layers directly under Capability.
    ''' The first gives a latitude-first EPSG:4326 box and scale denominators; the second gives only
    ''' an EX_GeographicBoundingBox.
    ''' </summary>
    Private Const Dokument130 As String =
        "<WMS_Capabilities version=""1.3.0"" xmlns=""http://www.opengis.net/wms""><Service><Title>Neu</Title></Service><Capability>" &
        "<Layer><Name>erste</Name><CRS>EPSG:4326</CRS><BoundingBox CRS=""EPSG:4326"" minx=""47"" miny=""5"" maxx=""55"" maxy=""15""/>" &
        "<MinScaleDenominator>1000</MinScaleDenominator><MaxScaleDenominator>50000</MaxScaleDenominator></Layer>" &
        "<Layer><Name>zweite</Name><EX_GeographicBoundingBox><westBoundLongitude>1</westBoundLongitude><eastBoundLongitude>2</eastBoundLongitude>" &
        "<southBoundLatitude>3</southBoundLatitude><northBoundLatitude>4</northBoundLatitude></EX_GeographicBoundingBox></Layer>" &
        "</Capability></WMS_Capabilities>"

    <Fact>
    Public Sub LiestEinDokument111MitVererbung()
        Dim Faehigkeiten As WmsFaehigkeiten = WmsFaehigkeiten.AusText(Dokument111)
        Assert.Equal(WmsFassung.Fassung111, Faehigkeiten.Fassung)
        Assert.Equal("Alt", Faehigkeiten.Dienst.Titel)
        Assert.Equal(2048, Faehigkeiten.Dienst.MaxBreite)
        Assert.Equal("http://alt.test/wms?", Faehigkeiten.KartenAnschrift)
        ' The format listed twice appears only once.
        Assert.Equal({"image/png"}, Faehigkeiten.KartenFormate)
        ' Only named layers are listed, so the root with just a title is left out.
        Assert.Equal({"kind", "eigen"}, Faehigkeiten.Ebenen.Select(Function(Ebene) Ebene.Name))

        ' EbeneNachName trims the name and ignores case.
        Dim Kind As WmsEbene = Faehigkeiten.EbeneNachName(" KIND ")
        ' The child's own system comes first, followed by the root's systems in the root's order.
        Assert.Equal({"EPSG:25832", "EPSG:4326", "EPSG:31468"}, Kind.Koordinatensysteme)
        ' The extent is inherited from the root's LatLonBoundingBox: minx 5, miny 47, maxx 15,
        ' maxy 55 become left 5, top 55, right 15, bottom 47.
        Assert.Equal(RechteckLatLng.AusKanten(5, 55, 15, 47), Kind.GeographischeAusdehnung.Value)
        Assert.Equal("EPSG:31468", Kind.Ausdehnungen.Single().Kennung)
        Assert.Equal("standard", Kind.Darstellungen.Single().Name)
        ' The style, the SRS bounding box and queryable="1" are all inherited from the root.
        Assert.True(Kind.Abfragbar)
        ' MassstabMin is converted from the inherited ScaleHint, while ScaleHintMin keeps the raw
        ' 0.5.
        Assert.Equal(1336.27, Kind.MassstabMin.Value, 0.01)
        Assert.Equal(0.5, Kind.ScaleHintMin.Value, 0.000001)

        Dim Eigen As WmsEbene = Faehigkeiten.EbeneNachName("eigen")
        ' An explicit queryable="0" overrides the inherited value.
        Assert.False(Eigen.Abfragbar)
        ' The layer's own LatLonBoundingBox replaces the inherited one.
        Assert.Equal(RechteckLatLng.AusKanten(6, 49, 7, 48), Eigen.GeographischeAusdehnung.Value)
        ' An unknown name gives Nothing.
        Assert.Null(Faehigkeiten.EbeneNachName("fehlt"))
    End Sub

    <Fact>
    Public Sub LiestEinDokument130MitSammelebene()
        Dim Faehigkeiten As WmsFaehigkeiten = WmsFaehigkeiten.AusStrom(New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(Dokument130)))
        Assert.Equal(WmsFassung.Fassung130, Faehigkeiten.Fassung)
        ' Zwei oberste Ebenen liegen unter einer Sammelebene ohne Namen
        Assert.False(Faehigkeiten.Wurzelebene.IstAbrufbar)
        ' Ebenen lists the two named layers found under the wrapping layer.
        Assert.Equal({"erste", "zweite"}, Faehigkeiten.Ebenen.Select(Function(Ebene) Ebene.Name))
        ' EPSG:4326 nennt in 1.3.0 die Breite zuerst
        Dim Erste As WmsEbene = Faehigkeiten.EbeneNachName("erste")
        ' In 1.3.0 the EPSG:4326 box puts latitude first: minx 47 and maxx 55 are latitudes,
        ' giving lng 5 to 15 and lat 47 to 55, the same box as in the 1.1.1 document.
        Assert.Equal(RechteckLatLng.AusKanten(5, 55, 15, 47), Erste.GeographischeAusdehnung.Value)
        ' MinScaleDenominator and MaxScaleDenominator are taken as given, without conversion.
        Assert.Equal(1000, Erste.MassstabMin.Value)
        Assert.Equal(50000, Erste.MassstabMax.Value)
        ' The fields west 1, east 2, south 3 and north 4 become left 1, top 4, right 2, bottom 3.
        Assert.Equal(RechteckLatLng.AusKanten(1, 4, 2, 3), Faehigkeiten.EbeneNachName("zweite").GeographischeAusdehnung.Value)
    End Sub

    <Fact>
    Public Sub FehlerhafteDokumenteGebenWmsAusnahme()
        ' A ServiceExceptionReport becomes a WmsAusnahme marked as coming from the service. The
        ' code attribute fills Kennung, and the trimmed text becomes the message.
        Dim Fehler As WmsAusnahme = Assert.Throws(Of WmsAusnahme)(
            Function() WmsFaehigkeiten.AusText("<ServiceExceptionReport><ServiceException code=""InvalidFormat""> Falsch </ServiceException></ServiceExceptionReport>"))
        Assert.True(Fehler.VomDienst)
        Assert.Equal("InvalidFormat", Fehler.Kennung)
        Assert.Equal("Falsch", Fehler.Message)

        ' An HTML root, a missing Service or Capability, a document with no layer, non-XML text
        ' and an empty string each throw WmsAusnahme not marked as coming from the service.
        For Each Dokument In {"<html/>", "<WMS_Capabilities><Capability/></WMS_Capabilities>", "<WMS_Capabilities><Service/></WMS_Capabilities>",
                          "<WMS_Capabilities><Service/><Capability/></WMS_Capabilities>", "kein xml", ""}
            Assert.False(Assert.Throws(Of WmsAusnahme)(Function() WmsFaehigkeiten.AusText(Dokument)).VomDienst)
        Next
    End Sub

    ''' <summary>
    ''' Die Werte der BBOX einer Anschrift, auf sechs Stellen gerundet.
    ''' </summary>
    Private Shared Function BoxIn(Anschrift As String) As Double()
        ' The BBOX= part is found by splitting at "&", and its values are parsed invariantly and
        ' rounded to six places so floating-point noise does not break the comparison.
        Dim Box As String = Anschrift.Split("&"c).Single(Function(Teil) Teil.StartsWith("BBOX=")).Substring(5)
        Return Box.Split(","c).Select(Function(Wert) Math.Round(Double.Parse(Wert, Globalization.CultureInfo.InvariantCulture), 6)).ToArray()
    End Function

    <Fact>
    Public Sub KachelAnschriftJeFassung()
        Dim Kachel As New KachelPunkt(1, 0)
        Dim Dienst As New WmsKachelProvider(Guid.NewGuid(), "WMS", FesteKachelraster.BkgTopPlusOpen) With {
            .Grundanschrift = "http://wms.test/?VERSION=1.1.1", .Ebene = "a", .Koordinatensystem = "EPSG:3857", .Format = "image/png"}
        Dim Links, Unten, Rechts, Oben As Double
        ' The expected box is formatted with "R" in the invariant culture, so the URL must carry
        ' exact round-trip values.
        FesteKachelraster.BkgTopPlusOpen.MeterRechteck(Kachel, 1, Links, Unten, Rechts, Oben)
        Dim Box As String = String.Join(",", {Links, Unten, Rechts, Oben}.Select(Function(Wert) Wert.ToString("R", Globalization.CultureInfo.InvariantCulture)))
        ' With 1.1.1 the URL uses SRS and TRANSPARENT=False, gets no STYLES when no style is set,
        ' and has an "&" added after the base URL.
        Assert.Equal("http://wms.test/?VERSION=1.1.1&REQUEST=GetMap&LAYERS=a&BBOX=" & Box & "&WIDTH=256&HEIGHT=256" &
                     "&FORMAT=image/png&SRS=EPSG:3857&TRANSPARENT=False", Dienst.KachelAnschrift(Kachel, 1))
        ' A base URL that already ends in "&" does not get a second one.
        Dienst.Grundanschrift = "http://wms.test/?VERSION=1.3.0&"
        ' The style is trimmed and added as STYLES, and version 1.3.0 switches SRS to CRS.
        Dienst.Darstellung = " fein "
        Dienst.Durchsichtig = True
        Assert.Equal("http://wms.test/?VERSION=1.3.0&REQUEST=GetMap&LAYERS=a&BBOX=" & Box & "&WIDTH=256&HEIGHT=256" &
                     "&FORMAT=image/png&CRS=EPSG:3857&TRANSPARENT=True&STYLES=fein", Dienst.KachelAnschrift(Kachel, 1))

        ' Auf einem Gradnetz tauscht 1.3.0 die Achsen, außer bei CRS:84
        Dim Grad As WmtsProjektion = WmtsProjektion.AusProj4("+proj=longlat +ellps=WGS84", -180, 90, {279541132.014},
                                                             {New KachelGroesse(2, 1)}, RechteckLatLng.AusKanten(-180, 90, 180, -90))
        ' The lower-case "version=1.3.0" still makes the provider use 1.3.0 behaviour.
        Dim Gradnetz As New WmsKachelProvider(Guid.NewGuid(), "Grad", Grad) With {
            .Grundanschrift = "http://wms.test/?version=1.3.0", .Ebene = "a", .Koordinatensystem = "EPSG:4326"}
        ' Tile 1,0 at level 0 of the 2x1 grid covers lng 0 to 180 and lat -90 to 90. With
        ' EPSG:4326 under 1.3.0 the BBOX starts with latitude: -90, 0, 90, 180.
        Assert.Equal({-90.0, 0, 90, 180}, BoxIn(Gradnetz.KachelAnschrift(Kachel, 0)))
        Gradnetz.Koordinatensystem = "CRS:84"
        ' CRS:84 keeps longitude first.
        Assert.Equal({0.0, -90, 180, 90}, BoxIn(Gradnetz.KachelAnschrift(Kachel, 0)))
        ' LetzteAnschrift holds the URL built by the most recent KachelAnschrift call.
        Assert.Equal(Gradnetz.KachelAnschrift(Kachel, 0), Gradnetz.LetzteAnschrift)
    End Sub

End Class
