Imports System.Globalization
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq

Public Class ConvertitoriTests

    ''' <summary>
    ''' One waypoint and two track points, only the first with an elevation, show whether a
    ''' converter counts the waypoint and how it fills a missing elevation.
    ''' </summary>
    Private Const Gpx As String =
        "<gpx xmlns=""http://www.topografix.com/GPX/1/1""><wpt lat=""45.0"" lon=""9.0""/>" &
        "<trk><trkseg><trkpt lat=""45.1"" lon=""9.1""><ele>120</ele></trkpt><trkpt lat=""45.2"" lon=""9.2""/></trkseg></trk></gpx>"

    ''' <summary>
    ''' Maps each Placemark name to the raw text of its first coordinates element, or Nothing; a
    ''' duplicate name makes ToDictionary throw.
    ''' </summary>
    Private Shared Function Segnaposti(kml As String) As Dictionary(Of String, String)
        Return XDocument.Load(kml).Descendants().Where(Function(x) x.Name.LocalName = "Placemark").
            ToDictionary(Function(p) p.Elements().First(Function(x) x.Name.LocalName = "name").Value,
                         Function(p) p.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "coordinates")?.Value)
    End Function

    <Fact>
    Sub GpxInKml_TracciatoConInizioEFine()
        Dim kml = FileTemporaneo(".kml")
        SenzaMessaggi(Sub() convertgps(FileTemporaneo(".gpx", Gpx), kml))

        Assert.True(sifatto)
        Dim punti = Segnaposti(kml)
        ' The KML track is expected to start at the waypoint, and a point without ele gets 0 as
        ' its third value.
        Assert.Equal("9.0,45.0,0 9.1,45.1,120 9.2,45.2,0", punti("Tracciato"))
        Assert.Equal("9.0,45.0,0", punti("Inizio"))
        Assert.Equal("9.2,45.2,0", punti("Fine"))
    End Sub

    <Fact>
    Sub GpxInKml_SenzaPuntiNonScriveNulla()
        Dim kml = FileTemporaneo(".kml")
        ' Setting the flag first makes the False assertion prove the converter cleared it.
        sifatto = True
        SenzaMessaggi(Sub() convertgps(FileTemporaneo(".gpx", "<gpx><trk/></gpx>"), kml))

        Assert.False(sifatto)
        ' The converter must not create the output, which FileTemporaneo left absent before the
        ' call.
        Assert.False(File.Exists(kml))
    End Sub

    <Fact>
    Sub GpxInGeoJson_InizioFineETracciato()
        Dim json = FileTemporaneo(".json")
        SenzaMessaggi(Sub() GpxConverter.ConvertGpxToJsonWithMarkers(FileTemporaneo(".gpx", Gpx), json))

        Assert.True(sifatto)
        Dim dati = JObject.Parse(File.ReadAllText(json))
        Assert.Equal("FeatureCollection", dati("type").ToString())
        Dim elementi = dati("features").ToDictionary(Function(f) f("properties")("name").ToString())
        Assert.Equal({"Inizio", "Fine", "Tracciato"}, elementi.Keys)
        Assert.Equal("Point", elementi("Inizio")("geometry")("type").ToString())
        ' Unlike the KML converter, this one is expected to ignore the waypoint: Inizio is the
        ' first track point and the line keeps two coordinates.
        Assert.Equal({9.1, 45.1}, elementi("Inizio")("geometry")("coordinates").Values(Of Double)())
        Assert.Equal({9.2, 45.2}, elementi("Fine")("geometry")("coordinates").Values(Of Double)())
        Assert.Equal("LineString", elementi("Tracciato")("geometry")("type").ToString())
        Assert.Equal(2, elementi("Tracciato")("geometry")("coordinates").Count())
    End Sub

    <Fact>
    Sub GpxInGeoJson_ErroreRilanciato()
        ' The track point has no lon, which the test expects to surface as a
        ' NullReferenceException.
        Dim gpx = FileTemporaneo(".gpx", "<gpx><trk><trkseg><trkpt lat=""45.1""/></trkseg></trk></gpx>")
        sifatto = True
        ' Assert.Throws runs inside SenzaMessaggi so a window opened before the rethrow is closed
        ' and cannot block the test.
        SenzaMessaggi(Sub() Assert.Throws(Of NullReferenceException)(Sub() GpxConverter.ConvertGpxToJsonWithMarkers(gpx, FileTemporaneo(".json"))))
        Assert.False(sifatto)
    End Sub

    <Fact>
    Sub JsonInKml_OgniGeometriaATuttiILivelli()
        ' Mixes features and livelli: a polygon with a hole, a Route with capitalised keys, a
        ' nameless Marker with lowercase keys and a Point with empty coordinates.
        Dim json = FileTemporaneo(".json", "{""type"":""FeatureCollection"",""features"":[" &
            "{""type"":""Feature"",""name"":""no"",""geometry"":{""type"":""Polygon"",""coordinates"":[[[1,2],[3,4],[5,6],[1,2]],[[7,7],[8,8],[9,9]]]},""properties"":{""name"":""Area"",""description"":""d""}}]," &
            """livelli"":[{""elementi"":[{""Type"":""Route"",""Coordinates"":[[1,2],[3,4]],""Name"":""Strada""}," &
            "{""type"":""Marker"",""coordinates"":[12.5,41.9],""tooltip"":""t""},{""type"":""Point"",""coordinates"":[]}]}]}")
        Dim kml = FileTemporaneo(".kml")
        SenzaMessaggi(Sub() ConvertJsonToKml(json, kml))

        Dim punti = Segnaposti(kml)
        Assert.Equal(3, punti.Count)
        ' Only the outer ring is expected, named from properties rather than the feature's own
        ' name key, with integers printed without decimals.
        Assert.Equal("1,2,0 3,4,0 5,6,0 1,2,0", punti("Area"))
        Assert.Equal("1,2,0 3,4,0", punti("Strada"))
        ' A Marker with no Name is expected to take this fixed title.
        Assert.Equal("12.5,41.9,0", punti("Elemento Senza Nome"))
    End Sub

    ''' <summary>
    ''' Splits a DXF into entities: each code 0 starts a dictionary and a repeated code keeps only
    ''' its last value, so an LWPOLYLINE exposes only its last vertex.
    ''' </summary>
    Private Shared Function Entita(dxf As String) As List(Of Dictionary(Of String, String))
        Dim righe = File.ReadAllLines(dxf)
        Dim elenco As New List(Of Dictionary(Of String, String))
        ' Stepping by two to Length - 2 reads whole code/value pairs; the file must start with
        ' code 0 or Last finds no entity.
        For i = 0 To righe.Length - 2 Step 2
            If righe(i) = "0" Then elenco.Add(New Dictionary(Of String, String) From {{"0", righe(i + 1)}})
            elenco.Last()(righe(i)) = righe(i + 1)
        Next
        Return elenco
    End Function

    <Fact>
    Sub GeoJsonInDxf_StratiInMetriDalCentro()
        ' Only Point and LineString set the centre: lon (12.001 + 12.0 + 12.002) / 3 = 12.001, lat
        ' 42, so the point lands at about 0,0. The first polygon keeps one non-zero vertex once
        ' its closing point is dropped, so it is skipped.
        Dim json = FileTemporaneo(".json", "{""type"":""FeatureCollection"",""features"":[" &
            "{""geometry"":{""type"":""Polygon"",""coordinates"":[[[0,0],[0,0],[12.0,42.0],[0,0]]]},""properties"":{}}," &
            "{""geometry"":{""type"":""Point"",""coordinates"":[12.001,42.0]},""properties"":{""nome"":""P1""}}," &
            "{""geometry"":{""type"":""LineString"",""coordinates"":[[12.0,42.0],[12.002,42.0]]},""properties"":{}}," &
            "{""geometry"":{""type"":""Polygon"",""coordinates"":[[[12.0,42.001],[12.002,42.001],[12.001,42.002],[12.0,42.001]]]},""properties"":{""name"":""A""}}]}")
        Dim dxf = FileTemporaneo(".dxf")
        SenzaMessaggi(Sub() dxf_converti(json, dxf))

        Dim tutte = Entita(dxf)
        ' Le variabili stanno dentro HEADER: ogni SECTION ha il suo solo ENDSEC.
        Assert.Equal("$PDSIZE", tutte.First()("9"))
        Assert.Equal(tutte.Where(Function(e) e("0") = "SECTION").Count(), tutte.Where(Function(e) e("0") = "ENDSEC").Count())
        Dim numero = Function(e As Dictionary(Of String, String), codice As String) Double.Parse(e(codice), CultureInfo.InvariantCulture)
        Dim metriPerGrado = 6378137.0 * Math.PI / 180
        Dim punto = tutte.Single(Function(e) e("0") = "POINT")
        Assert.Equal("PUNTO", punto("8"))
        Assert.Equal(0, numero(punto, "10"), 6)
        Assert.Equal(0, numero(punto, "20"), 6)
        Assert.Equal("P1", tutte.Single(Function(e) e("0") = "TEXT" AndAlso e("8") = "TESTI_PUNTO")("1"))
        Dim linea = tutte.Single(Function(e) e("0") = "LINE")
        Assert.Equal("LINEA", linea("8"))
        ' The line runs 0.001 degrees of longitude each side of the centre, scaled by cos 42.
        Assert.Equal(-0.001 * metriPerGrado * Math.Cos(42 * Math.PI / 180), numero(linea, "10"), 6)
        Assert.Equal(0.001 * metriPerGrado * Math.Cos(42 * Math.PI / 180), numero(linea, "11"), 6)
        Dim poligono = tutte.Single(Function(e) e("0") = "LWPOLYLINE" AndAlso e("8") = "POLIGONO")
        ' Four ring points minus the closing one give three vertices.
        Assert.Equal("3", poligono("90"))
        Assert.Equal("A", tutte.Single(Function(e) e("0") = "TEXT" AndAlso e("8") = "TESTI_POLIGONO")("1"))
        ' Il riquadro supera i limiti degli elementi del 5% del lato maggiore, qui l'altezza.
        Dim margine = 0.05 * 0.002 * metriPerGrado
        Dim riquadro = tutte.Single(Function(e) e("0") = "LWPOLYLINE" AndAlso e("8") = "INQUADRAMENTO")
        ' Entita keeps the frame's fourth vertex (minX, maxY); height 0.002 degrees beats width
        ' 0.002 * cos 42, so the margin is 5% of the height, applied to the line's start and the
        ' polygon's top.
        Assert.Equal(numero(linea, "10") - margine, numero(riquadro, "10"), 6)
        Assert.Equal(0.002 * metriPerGrado + margine, numero(riquadro, "20"), 6)
        Assert.Equal("EOF", File.ReadAllLines(dxf).Last())
    End Sub

    <Fact>
    Sub Wgs84InGaussBoaga_FusoDallaLongitudine()
        ' Valori attesi entro un metro, con lo spostamento di datum Monte Mario - WGS84 dell'Italia peninsulare.
        Dim ovest = ConvertWgs84ToGaussBoaga(45.0, 9.0)
        Assert.InRange(ovest.Item1, 1500026.5, 1500028.5)
        Assert.InRange(ovest.Item2, 4982968.5, 4982970.5)
        ' Longitudes 11.99 and 12.0 land in different easting ranges, so the zone is expected to
        ' switch at 12 degrees.
        Assert.InRange(ConvertWgs84ToGaussBoaga(42.0, 11.99).Item1, 1700000, 1800000)
        Assert.InRange(ConvertWgs84ToGaussBoaga(42.0, 12.0).Item1, 2200000, 2300000)
        Dim est = ConvertWgs84ToGaussBoaga(41.0, 15.0)
        Assert.InRange(est.Item1, 2520006.5, 2520008.5)
        Assert.InRange(est.Item2, 4538763.8, 4538765.8)
    End Sub

End Class
