' Loads a GeoJSON FeatureCollection onto a GMap control as markers, routes and polygons.
' ImportaDaGeoJSON checks the top-level type, adds a new overlay named DatiImportati to the map
' and fills it feature by feature, turning GeoJSON [lng, lat] pairs into PointLatLng. Each
' coordinate read is also written to the shared field posx, so afterwards it holds the last
' coordinate processed. Errors are caught and shown in a message box.
Imports System.IO
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Module importa_json

    Public Sub ImportaDaGeoJSON(ByVal filePath As String, mappa As GMapControl)

        Try
            ' Verifica che il file esista
            If Not File.Exists(filePath) Then
                Throw New FileNotFoundException("Il file GeoJSON specificato non esiste.", filePath)
            End If

            ' Legge il contenuto del file GeoJSON
            Dim geoJsonString As String = File.ReadAllText(filePath)

            ' Deserializza la stringa JSON nella struttura desiderata
            Dim geoJsonData = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(geoJsonString)

            ' Controlla se il JSON contiene una FeatureCollection
            If geoJsonData Is Nothing OrElse Not geoJsonData.ContainsKey("type") OrElse geoJsonData("type").ToString() <> "FeatureCollection" Then
                Throw New InvalidDataException("Il file non è una FeatureCollection GeoJSON valida.")
            End If

            Dim geoJsonOverlay As New GMapOverlay("DatiImportati")
            ' The overlay is attached before any feature is read, so features converted before an
            ' error stay on the map. Each call adds another overlay rather than replacing an
            ' earlier one.
            mappa.Overlays.Add(geoJsonOverlay)

            ' With a Dictionary(Of String, Object) target, Json.NET keeps nested arrays as JArray,
            ' which makes this cast work. A missing features key throws and ends in the error
            ' message.
            Dim features As JArray = DirectCast(geoJsonData("features"), JArray)

            For Each feature In features
                Dim geometry = feature("geometry")
                Dim properties = feature("properties")

                ' A feature whose geometry is missing or null makes this lookup throw, which stops
                ' the whole loop rather than skipping that feature. Geometry types other than the
                ' three handled below, such as MultiPolygon, are passed over without notice.
                Dim type = geometry("type").ToString()
                Dim coordinates = geometry("coordinates")
                
                If type = "Point" Then
                    ' Per i punti, le coordinate sono una coppia [lng, lat]
                    Dim lng As Double = Convert.ToDouble(coordinates(0))
                    Dim lat As Double = Convert.ToDouble(coordinates(1))
                    ' GeoJSON stores longitude first, so [12.4964, 41.9028] becomes Lat 41.9028,
                    ' Lng 12.4964.
                    Dim point As New PointLatLng(lat, lng)
                    posx.Lat = lat
                    posx.Lng = lng
                    Dim marker As New GMarkerGoogle(point, GMarkerGoogleType.red_pushpin)
                    marker.IsHitTestVisible = True
                    ' The name, when present, becomes a hover tooltip; a marker without one has no
                    ' tooltip.
                    Dim nameToken As JToken = If(properties IsNot Nothing, properties.SelectToken("name"), Nothing)
                    If nameToken IsNot Nothing Then
                        marker.ToolTipText = nameToken.ToString()
                        marker.ToolTipMode = MarkerTooltipMode.OnMouseOver
                    End If
                    geoJsonOverlay.Markers.Add(marker)
                ElseIf type = "LineString" Then
                    ' Per le linee, le coordinate sono una serie di coppie [lng, lat]
                    Dim points As New List(Of PointLatLng)()
                    For Each coord In coordinates
                        Dim lng As Double = Convert.ToDouble(coord(0))
                        Dim lat As Double = Convert.ToDouble(coord(1))
                        points.Add(New PointLatLng(lat, lng))
                        posx.Lat = lat
                        posx.Lng = lng
                    Next
                    Dim routeName As String = "Percorso Importato"
                    Dim nameToken As JToken = If(properties IsNot Nothing, properties.SelectToken("name"), Nothing)
                    If nameToken IsNot Nothing Then
                        routeName = nameToken.ToString()
                    End If
                    Dim route As New GMapRoute(points, routeName)
                    route.IsHitTestVisible = True
                    route.Stroke = New Pen(Drawing.Color.Blue, 3)
                    geoJsonOverlay.Routes.Add(route)
                ElseIf type = "Polygon" Then
                    ' Per i poligoni, le coordinate sono una serie di linee chiuse
                    Dim points As New List(Of PointLatLng)()
                    ' Only the outer ring is read, so holes are dropped. The closing point that
                    ' repeats the first one is kept as a vertex.
                    Dim polygonCoordinates As JToken = coordinates(0) ' Prende solo l'anello esterno
                    For Each coord In polygonCoordinates
                        Dim lng As Double = Convert.ToDouble(coord(0))
                        Dim lat As Double = Convert.ToDouble(coord(1))
                        points.Add(New PointLatLng(lat, lng))
                        posx.Lat = lat
                        posx.Lng = lng
                    Next
                    Dim polygonName As String = "Poligono Importato"
                    Dim nameToken As JToken = If(properties IsNot Nothing, properties.SelectToken("name"), Nothing)
                    If nameToken IsNot Nothing Then
                        polygonName = nameToken.ToString()
                    End If
                    Dim polygon As New GMapPolygon(points, polygonName)
                    polygon.IsHitTestVisible = True
                    polygon.Fill = New SolidBrush(Drawing.Color.FromArgb(50, Drawing.Color.Green))
                    polygon.Stroke = New Pen(Drawing.Color.Green, 2)
                    geoJsonOverlay.Polygons.Add(polygon)
                End If
            Next

            ' One refresh after the loop redraws all the added elements together.
            mappa.Refresh()
            MsgBox("Importato file GeoJSON", vbInformation + vbOKOnly, "Importa file JSON")
        Catch ex As Exception
            MsgBox($"Errore durante l'importazione del file GeoJSON: {ex.Message}", vbOKOnly + vbCritical, "Errore Importazione")
        End Try
    End Sub

End Module
