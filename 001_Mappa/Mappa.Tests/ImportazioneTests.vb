Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers

Public Class ImportazioneTests

    ''' <summary>
    ''' Polygons cover three TAGU cases: empty, a path in another folder ending in the temp image's
    ''' name, and a missing file; the second marker has an unrecognised type.
    ''' </summary>
    Private Shared Function DatiMappa(immagine As String) As String
        Return FileTemporaneo(".json", "{""Markers"":[{""Lat"":45,""Lng"":9,""Type"":""RED_PUSHPIN"",""Title"":""Uno""},{""Lat"":45.1,""Lng"":9.1,""Type"":""blu""}]," &
            """Routes"":[{""Name"":""Strada"",""Points"":[{""Lat"":45,""Lng"":9},{""Lat"":45.2,""Lng"":9.2}]}]," &
            """Polygons"":[{""Name"":""Verde"",""TAGU"":"""",""Points"":[{""Lat"":45,""Lng"":9},{""Lat"":45.1,""Lng"":9},{""Lat"":45,""Lng"":9.1}]}," &
            "{""Name"":""Foto"",""TAGU"":""/altrove/" & immagine & """,""Points"":[{""Lat"":45,""Lng"":9},{""Lat"":45.1,""Lng"":9},{""Lat"":45,""Lng"":9.1}]}," &
            "{""Name"":""Manca"",""TAGU"":""manca.png"",""Points"":[{""Lat"":45,""Lng"":9},{""Lat"":45.1,""Lng"":9},{""Lat"":45,""Lng"":9.1}]}]}")
    End Function

    <Fact>
    Sub DatiMappa_SostituisconoLoStratoEDisegnanoOgniElemento()
        Dim immagine = FileTemporaneo(".png")
        Using bmp As New Bitmap(4, 4)
            bmp.Save(immagine, Imaging.ImageFormat.Png)
        End Using
        ' With qpath on the image's folder, the test expects the foreign TAGU path to resolve by
        ' file name to this image.
        qpath = Path.GetDirectoryName(immagine)
        Dim mappa As New GMapControl With {.Size = New Size(400, 300)}
        Dim vecchio As New GMapOverlay("mioOverlay")
        ' A pre-existing overlay with the same id lets the test check that it is replaced, not
        ' reused.
        mappa.Overlays.Add(vecchio)

        ' Each pass feeds vecchio forward, so the second import must also replace the first
        ' import's overlay; margine sets the textured polygon's border width to 0 or 2.
        For Each conBordo In {False, True}
            margine = conBordo
            ImportaEDisegnaDatiMappa(DatiMappa(Path.GetFileName(immagine)), mappa)

            Dim strato = mappa.Overlays.Single(Function(o) o.Id = "mioOverlay")
            Assert.NotSame(vecchio, strato)
            ' The unknown type blu is expected to fall back to red.
            Assert.Equal({"red_pushpin", "red"}, strato.Markers.Cast(Of GMarkerGoogle).Select(Function(m) m.Type.ToString()))
            Assert.Equal("Uno", strato.Markers(0).ToolTipText)
            Assert.Equal(2, strato.Routes.Single().Points.Count)
            ' Two polygons means the one whose image file is missing is not added.
            Assert.Equal(2, strato.Polygons.Count)
            Assert.Equal("COLORE", strato.Polygons(0).Tag)
            Dim foto = Assert.IsType(Of GMapTexturedPolygon)(strato.Polygons(1))
            Assert.Equal(immagine, foto.Tag)
            Assert.Equal(If(conBordo, 2, 0), foto.Stroke.Width)
            vecchio = strato
        Next
    End Sub

    <Fact>
    Sub ImmagineSovrapposta_DisegnataDallaSuaPosizione()
        ' The end corner lies south-east of the start, so OnRender gets a positive width and
        ' height and the image grows right and down from the start corner.
        Dim mappa As New GMapControl With {.Size = New Size(200, 200), .BackColor = Color.White, .Zoom = 10, .Position = New PointLatLng(45.02, 8.98)}
        Dim blu As New Bitmap(30, 30)
        Using g = Graphics.FromImage(blu)
            g.Clear(Color.Blue)
        End Using
        Dim strato As New GMapOverlay("immagine")
        strato.Markers.Add(New GMapImageOverlay(New PointLatLng(45.05, 8.95), New PointLatLng(44.95, 9.05), blu, mappa))
        mappa.Overlays.Add(strato)
        Dim disegno As New Bitmap(200, 200)
        mappa.DrawToBitmap(disegno, New Rectangle(0, 0, 200, 200))

        Dim angolo = mappa.FromLatLngToLocal(New PointLatLng(45.05, 8.95))
        ' Three pixels inside the start corner must be image, three outside must be background.
        Assert.Equal(Color.Blue.ToArgb(), disegno.GetPixel(CInt(angolo.X) + 3, CInt(angolo.Y) + 3).ToArgb())
        Assert.Equal(Color.White.ToArgb(), disegno.GetPixel(CInt(angolo.X) - 3, CInt(angolo.Y) - 3).ToArgb())
    End Sub

    <Fact>
    Sub DatiMappa_FileMancanteLanciaEccezione()
        ' FileTemporaneo without text creates no file, so the import is expected to let
        ' FileNotFoundException out.
        Assert.Throws(Of FileNotFoundException)(Sub() ImportaEDisegnaDatiMappa(FileTemporaneo(".json"), New GMapControl()))
    End Sub

    <Fact>
    Sub GeoJson_ElementiSulloStratoDatiImportati()
        Dim mappa As New GMapControl()
        Dim json = FileTemporaneo(".json", "{""type"":""FeatureCollection"",""features"":[" &
            "{""geometry"":{""type"":""Point"",""coordinates"":[9,45]},""properties"":{""name"":""P""}}," &
            "{""geometry"":{""type"":""Polygon"",""coordinates"":[[[9,45],[9.1,45],[9,45.1],[9,45]]]},""properties"":{}}," &
            "{""geometry"":{""type"":""LineString"",""coordinates"":[[9,45],[9.5,45.5]]},""properties"":{""name"":""L""}}]}")
        SenzaMessaggi(Sub() ImportaDaGeoJSON(json, mappa))

        Dim strato = mappa.Overlays.Single(Function(o) o.Id = "DatiImportati")
        Assert.Equal("P", strato.Markers.Single().ToolTipText)
        ' GeoJSON orders coordinates lon, lat, so [9,45] must become PointLatLng(45, 9).
        Assert.Equal(New PointLatLng(45, 9), strato.Markers.Single().Position)
        Assert.Equal("L", strato.Routes.Single().Name)
        ' The ring's closing point is kept, giving four points.
        Assert.Equal(4, strato.Polygons.Single().Points.Count)
        ' posx is expected to hold the last LineString coordinate.
        Assert.Equal(New PointLatLng(45.5, 9.5), posx)

        Dim altro = FileTemporaneo(".json", "{""type"":""Feature"",""features"":[]}")
        SenzaMessaggi(Sub() ImportaDaGeoJSON(altro, mappa))
        ' A document whose type is not FeatureCollection must leave DatiImportati as the only
        ' overlay.
        Assert.Single(mappa.Overlays)
    End Sub

End Class
