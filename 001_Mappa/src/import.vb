Imports System.IO
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json

Module import

    Public Property Stirng As Object
    Public posx As New PointLatLng
    Public PERCORSO0 As String
    ' Cartella in cui si cercano le immagini dei poligoni con texture.
    Public qpath As String
    ' True: i poligoni con texture importati hanno il bordo.
    Public margine As Boolean
    ''' <summary>
    ''' Replaces the "mioOverlay" overlay with the markers, routes and polygons read from a
    ''' MapDataExport file, then zooms to cover all loaded points. A missing file or a parse error
    ''' goes to the caller. An empty file deserializes to Nothing, and the first property access
    ''' then throws.
    ''' </summary>
    Public Sub ImportaEDisegnaDatiMappa(ByVal filePath As String, mappa As GMapControl)

        If Not File.Exists(filePath) Then
            Throw New FileNotFoundException("Il file di configurazione della mappa non è stato trovato.", filePath)
        End If

        Dim jsonString As String = File.ReadAllText(filePath)

        ' Converti la stringa JSON in un oggetto MapDataExport
        Dim importedData As MapDataExport = JsonConvert.DeserializeObject(Of MapDataExport)(jsonString)

        ' Disegno sulla mappa
        Dim overlay = mappa.Overlays.FirstOrDefault(Function(o) o.Id = "mioOverlay")
        mappa.HoldInvalidation = True

        ' The old overlay is emptied and removed before the new one is built, so only the items
        ' from this file remain.
        If overlay IsNot Nothing Then
            overlay.Markers.Clear()
            overlay.Routes.Clear()
            ' Le immagini dei poligoni con texture si rilasciano, e con loro i file che tengono bloccati.
            For Each poligono As GMapTexturedPolygon In overlay.Polygons.OfType(Of GMapTexturedPolygon)()
                poligono.TextureImage.Dispose()
            Next
            overlay.Polygons.Clear()
            mappa.Overlays.Remove(overlay)
        End If

        mappa.HoldInvalidation = False
        ' Crea il nuovo overlay per gli elementi caricati
        Dim nuovoOverlay = New GMapOverlay("mioOverlay")
        Dim allPoints As New List(Of PointLatLng)()

        ' Carica Marker
        If importedData.Markers IsNot Nothing Then
            For Each markerData In importedData.Markers
                Dim latLng = New PointLatLng(markerData.Lat, markerData.Lng)
                Dim markerType As GMarkerGoogleType = GMarkerGoogleType.red
                posx = latLng
                allPoints.Add(latLng) ' Aggiungi questo punto
                If Not String.IsNullOrEmpty(markerData.Type) Then
                    Dim parsedType As GMarkerGoogleType
                    ' The parse ignores case. An unknown type name keeps the red default.
                    If [Enum].TryParse(Of GMarkerGoogleType)(markerData.Type, True, parsedType) Then
                        markerType = parsedType
                    End If
                End If
                Dim newMarker = New GMarkerGoogle(latLng, markerType)
                newMarker.ToolTipText = markerData.Title
                newMarker.ToolTipMode = MarkerTooltipMode.OnMouseOver

                nuovoOverlay.Markers.Add(newMarker)
            Next
        End If

        ' Carica Percorsi
        If importedData.Routes IsNot Nothing Then
            For Each routeData In importedData.Routes
                Dim routePoints As New List(Of PointLatLng)()
                For Each pointData In routeData.Points
                    Dim latLng = New PointLatLng(pointData.Lat, pointData.Lng)
                    routePoints.Add(latLng)
                    allPoints.Add(latLng) ' Aggiungi questo punto
                    posx = latLng
                Next
                Dim newRoute = New GMapRoute(routePoints, routeData.Name)
                newRoute.Name = routeData.Name
                newRoute.Tag = routeData.Name
                newRoute.IsHitTestVisible = True
                newRoute.Stroke = New System.Drawing.Pen(System.Drawing.Color.Blue, 3)
                nuovoOverlay.Routes.Add(newRoute)
            Next
        End If

        ' Carica Poligoni
        If importedData.Polygons IsNot Nothing Then
            For Each polygonData In importedData.Polygons
                Dim polygonPoints As New List(Of PointLatLng)()
                For Each pointData In polygonData.Points
                    Dim latLng = New PointLatLng(pointData.Lat, pointData.Lng)
                    polygonPoints.Add(latLng)
                    allPoints.Add(latLng) ' Aggiungi questo punto
                    posx = latLng
                Next

                ' An empty TAGU becomes "COLORE", which draws a plain green fill. Any other value
                ' is taken as an image path.
                If polygonData.TAGU = "" Then
                    polygonData.TAGU = "COLORE"
                End If

                If polygonData.TAGU = "COLORE" Or polygonData.TAGU = "" Then
                    Dim newPolygon = New GMapPolygon(polygonPoints, polygonData.Name)
                    newPolygon.Name = polygonData.Name
                    newPolygon.Tag = polygonData.TAGU
                    newPolygon.IsHitTestVisible = True
                    newPolygon.Fill = New SolidBrush(Color.FromArgb(50, Color.Green))

                    newPolygon.Stroke = New Pen(Drawing.Color.Green, 2)
                    nuovoOverlay.Polygons.Add(newPolygon)
                Else

                    ' Only the file name of the stored path is kept and looked up under qpath. For
                    ' example, "C:\x\area.png" becomes Path.Combine(qpath, "area.png"). TAGU on the
                    ' loaded data is rewritten to this path.
                    Dim nomefile = Path.GetFileName(polygonData.TAGU)
                    polygonData.TAGU = Path.Combine(qpath, nomefile)


                    ' When the image is not there, the polygon is not added at all, but its points
                    ' still count toward the zoom bounds.
                    If System.IO.File.Exists(polygonData.TAGU) Then
                        ' caricao imaggine file

                        Dim img As Image = Image.FromFile(polygonData.TAGU)
                        ' Image.FromFile keeps the image file locked for as long as the Image
                        ' exists.
                        Dim TexturedPolygon As New GMapTexturedPolygon(polygonPoints, "AreaStato", img)
                        TexturedPolygon.Name = polygonData.Name
                        TexturedPolygon.Tag = polygonData.TAGU
                        TexturedPolygon.IsHitTestVisible = True

                        ' A zero-width pen makes OnRender skip the border.
                        If margine = False Then
                            TexturedPolygon.Stroke = New Pen(Color.Transparent, 0)
                        Else
                            TexturedPolygon.Stroke = New Pen(Drawing.Color.BlueViolet, 2) ' Bordo blu-violetto con spessore 2
                        End If
                        nuovoOverlay.Polygons.Add(TexturedPolygon)

                    End If

                End If

            Next
        End If

        mappa.Overlays.Add(nuovoOverlay)
        If allPoints.Count > 0 Then
            ' Crea una rotta invisibile per lo zoom
            Dim zoomRoute As New GMapRoute(allPoints, "temp_zoom")
            mappa.ZoomAndCenterRoute(zoomRoute)
        End If
        ' posx holds the last point loaded here or by an earlier import. It is replaced only when
        ' it is exactly 0,0.
        If posx.Lat = 0 And posx.Lng = 0 Then
            ' coordinate di Roma
            posx.Lat = 41.9028
            posx.Lng = 12.4964

        End If
        mappa.Refresh()
    End Sub

End Module

''' <summary>
''' Dati della mappa salvati in JSON: marker, percorsi e poligoni.
''' </summary>
Public Class MapDataExport
    Public Property Markers As List(Of MarkerData)
    Public Property Routes As List(Of RouteData)
    Public Property Polygons As List(Of PolygonData)
End Class

Public Class MarkerData
    Public Property Lat As Double
    Public Property Lng As Double
    Public Property Type As String
    Public Property Title As String
End Class

Public Class RouteData
    Public Property Name As String
    Public Property Points As List(Of PointData)
End Class

''' <summary>
''' TAGU: "COLORE" o vuoto per un poligono a tinta unita, altrimenti il percorso dell'immagine.
''' </summary>
Public Class PolygonData
    Public Property Name As String
    Public Property TAGU As String
    Public Property Points As List(Of PointData)
End Class

Public Class PointData
    Public Property Lat As Double
    Public Property Lng As Double
End Class
