' Converts a GPX file into either a KML document or a GeoJSON FeatureCollection, each with start
' and end markers and a line for the whole track. The module routine convertgps reads every trkpt
' and wpt, keeps coordinates as text, and builds the KML tree with LINQ to XML. GpxConverter
' parses only trkpt points as numbers and fills the GMap classes, which Json.NET serializes by
' their property names. Both routines clear the shared flag sifatto on entry and set it only after
' the output file is written, so callers read it after the call returns.
Imports System.IO
Imports System.Xml.Linq
Imports Newtonsoft.Json


Module gps
    ''' <summary>
    ''' Shared by convertgps and GpxConverter.ConvertGpxToJsonWithMarkers as the only success
    ''' signal; it is True only after the last conversion saved its file.
    ''' </summary>
    Public sifatto As Boolean

    ''' <summary>
    ''' Reads the GPX at percorsoGpx and writes a KML to percorsoKml. Errors and empty input are reported in a
    ''' message box and not rethrown, so sifatto is the only result signal.
    ''' </summary>
    Public Sub convertgps(percorsoGpx As String, percorsoKml As String)
        ' Cleared before the Try so that an empty file, a load error or a save error all leave it
        ' False.
        sifatto = False

        ' Every exception in this block is shown in a message box and swallowed, so the caller
        ' never sees it.
        Try

            ' Points are matched by local name below, so GPX files with any namespace or none are
            ' read.
            Dim xdoc As XDocument = XDocument.Load(percorsoGpx)

            ' Cerca sia trkpt che wpt
            Dim puntiRaw = xdoc.Descendants().
            Where(Function(x) x.Name.LocalName = "trkpt" Or x.Name.LocalName = "wpt")

            ' Values stay strings and are never parsed; a point without a lat or lon attribute
            ' throws here and ends in the Catch.
            Dim listaPunti = puntiRaw.Select(Function(pt)
                                                 ' Cerca il valore solo se l'elemento esiste, altrimenti imposta a "0"
                                                 Dim latVal = pt.Attribute("lat").Value.Replace(",", ".")
                                                 ' Commas become dots, so lat="45,5" lon="9,1" with
                                                 ' no ele gives the KML text "9.1,45.5,0".
                                                 Dim lonVal = pt.Attribute("lon").Value.Replace(",", ".")
                                                 ' The null-conditional operator yields Nothing when
                                                 ' there is no ele child, and the If below turns that
                                                 ' into "0".
                                                 Dim eleVal = pt.Elements().
                            FirstOrDefault(Function(e) e.Name.LocalName = "ele")?.Value.Replace(",", ".")

                                                 ' Anonymous type with string members Lat, Lon and
                                                 ' Ele, in the order the points appear in the file.
                                                 Return New With {.Lat = latVal, .Lon = lonVal, .Ele = If(eleVal, "0")}
                                             End Function).ToList()


            ' With no trkpt or wpt the user is warned and no KML is written, and sifatto stays
            ' False.
            If listaPunti.Count = 0 Then
                MessageBox.Show("Nessun punto trovato nel file GPX. Verifica la struttura dell'XML.", "Errore", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' Prepara le coordinate per il file KML
            Dim coordinate As New List(Of String)
            ' KML puts longitude before latitude, which is the reverse of the GPX attribute order.
            For Each p In listaPunti
                ' Formato KML: longitude,latitude,elevazione (separato da spazio)
                coordinate.Add($"{p.Lon},{p.Lat},{p.Ele}")
            Next

            ' The LineString coordinates element takes tuples separated by spaces.
            Dim coordinateTracciato = String.Join(" ", coordinate)
            ' First and Last are safe here because the empty list already returned; a file with
            ' one point gives equal start and end.
            Dim primoPunto = listaPunti.First()
            Dim coordinateStart = $"{primoPunto.Lon},{primoPunto.Lat},{primoPunto.Ele}"

            ' Coordinate di fine (Ultimo punto)
            Dim ultimoPunto = listaPunti.Last()
            Dim coordinateEnd = $"{ultimoPunto.Lon},{ultimoPunto.Lat},{ultimoPunto.Ele}"


            ' Generazione del file KML
            Dim ns As XNamespace = "http://opengis.net"
            ' The tree holds three styles, one folder with the track line clamped to the ground,
            ' and one folder with the start and end points.
            Dim kmlDoc As New XDocument(New XDeclaration("1.0", "UTF-8", Nothing),
            New XElement(ns + "kml",
                New XElement(ns + "Document",
                    New XElement(ns + "name", "Traccia Google Maps"),
                    New XElement(ns + "open", "1"),
                    New XElement(ns + "Style", New XAttribute("id", "style_linea"), New XElement(ns + "LineStyle", New XElement(ns + "color", "ff0000ff"), New XElement(ns + "width", "4"))),
                    New XElement(ns + "Style", New XAttribute("id", "style_inizio"), New XElement(ns + "IconStyle", New XElement(ns + "scale", "1.1"), New XElement(ns + "Icon", New XElement(ns + "href", "http://google.com")))),
                    New XElement(ns + "Style", New XAttribute("id", "style_fine"), New XElement(ns + "IconStyle", New XElement(ns + "scale", "1.1"), New XElement(ns + "Icon", New XElement(ns + "href", "http://google.com")))),
                    New XElement(ns + "Folder", New XElement(ns + "name", "Percorsi"),
                        New XElement(ns + "Placemark", New XElement(ns + "name", "Tracciato"), New XElement(ns + "styleUrl", "#style_linea"),
                            New XElement(ns + "LineString", New XElement(ns + "tessellate", "1"), New XElement(ns + "altitudeMode", "clampToGround"), New XElement(ns + "coordinates", coordinateTracciato))
                        )
                    ),
                    New XElement(ns + "Folder", New XElement(ns + "name", "Punti di Riferimento"),
                        New XElement(ns + "Placemark", New XElement(ns + "name", "Inizio"), New XElement(ns + "styleUrl", "#style_inizio"), New XElement(ns + "Point", New XElement(ns + "coordinates", coordinateStart))),
                        New XElement(ns + "Placemark", New XElement(ns + "name", "Fine"), New XElement(ns + "styleUrl", "#style_fine"), New XElement(ns + "Point", New XElement(ns + "coordinates", coordinateEnd)))
                    )
                )
            ))

            ' The file is fully written before the success message and before sifatto becomes
            ' True.
            kmlDoc.Save(percorsoKml)
            MessageBox.Show("Conversione completata con successo! File KML pronto per Google Maps.", "Successo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            sifatto = True

        Catch ex As Exception
            ' Only the exception message is shown, and sifatto keeps the False set at entry.
            MessageBox.Show("Errore durante la conversione: " & ex.Message, "Errore Critico", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

End Module


''' <summary>
''' Writes GeoJSON built from trkpt points only; waypoints are ignored here.
''' </summary>
Public Class GpxConverter

    ''' <summary>
    ''' Unlike convertgps, this routine rethrows after reporting, so callers must handle the
    ''' exception as well as read sifatto.
    ''' </summary>
    Public Shared Sub ConvertGpxToJsonWithMarkers(gpxFilePath As String, jsonOutputPath As String)
        ' Refers to the gps module field, reachable here without qualification.
        sifatto = False
        Try
            ' 1. Caricamento XML
            Dim xml As XDocument = XDocument.Load(gpxFilePath)
            ' The root's namespace is applied to trkpt, so only track points in that same
            ' namespace are found.
            Dim ns As XNamespace = xml.Root.Name.Namespace
            Dim geoJsonData As New GMapDataOutput()

            ' Materialized once, because the list is counted, looped over, and read at its first
            ' and last items.
            Dim trkPoints = xml.Descendants(ns + "trkpt").ToList()

            ' With no track points, an empty FeatureCollection is still written and sifatto
            ' becomes True.
            If trkPoints.Count > 0 Then
                ' 2. Generazione Coordinate LineString (Tracciato)
                Dim lineCoordinates As New List(Of List(Of Double))
                For Each pt In trkPoints
                    ' Parsed with the invariant culture, so a comma decimal separator fails and
                    ' the exception is rethrown.
                    Dim lat As Double = Double.Parse(pt.Attribute("lat").Value, System.Globalization.CultureInfo.InvariantCulture)
                    Dim lon As Double = Double.Parse(pt.Attribute("lon").Value, System.Globalization.CultureInfo.InvariantCulture)
                    ' Each position is a two-item list [lon, lat] in GeoJSON order, without
                    ' elevation.
                    lineCoordinates.Add(New List(Of Double) From {lon, lat})
                Next

                ' Punto di Inizio (Primo elemento)
                Dim firstPt = trkPoints.First()
                ' Parsed again from the first element, giving the same values as the first item of
                ' lineCoordinates.
                Dim latStart As Double = Double.Parse(firstPt.Attribute("lat").Value, System.Globalization.CultureInfo.InvariantCulture)
                Dim lonStart As Double = Double.Parse(firstPt.Attribute("lon").Value, System.Globalization.CultureInfo.InvariantCulture)

                ' Feature order in the output is Inizio, then Fine, then Tracciato.
                geoJsonData.features.Add(New GMapFeature() With {
                .geometry = New GMapGeometry() With {
                    .type = "Point",
                    .coordinates = New List(Of Double) From {lonStart, latStart}
                },
                .properties = New GMapProperties() With {
                    .name = "Inizio",
                    .description = "Marker tipo: GMap.NET.WindowsForms.Markers.GMarkerGoogle"
                }
            })

                ' Punto di Fine (Ultimo elemento)
                Dim lastPt = trkPoints.Last()
                ' Parsed from the last element; a single-point track gives the same start and end
                ' coordinates.
                Dim latEnd As Double = Double.Parse(lastPt.Attribute("lat").Value, System.Globalization.CultureInfo.InvariantCulture)
                Dim lonEnd As Double = Double.Parse(lastPt.Attribute("lon").Value, System.Globalization.CultureInfo.InvariantCulture)

                geoJsonData.features.Add(New GMapFeature() With {
                .geometry = New GMapGeometry() With {
                    .type = "Point",
                    .coordinates = New List(Of Double) From {lonEnd, latEnd}
                },
                .properties = New GMapProperties() With {
                    .name = "Fine",
                    .description = "Marker tipo: GMap.NET.WindowsForms.Markers.GMarkerGoogle"
                }
            })

                ' Aggiunta della Geometria LineString principale
                geoJsonData.features.Add(New GMapFeature() With {
                .geometry = New GMapGeometry() With {
                    .type = "LineString",
                    .coordinates = lineCoordinates
                },
                .properties = New GMapProperties() With {
                    .name = "Tracciato",
                    .description = "Percorso con " & trkPoints.Count & " punti"
                }
            })
            End If

            ' Serializzazione e Salvataggio
            Dim jsonResult As String = JsonConvert.SerializeObject(geoJsonData, Formatting.Indented)
            ' Writes the indented JSON text to jsonOutputPath.
            File.WriteAllText(jsonOutputPath, jsonResult)
            sifatto = True
            MessageBox.Show("Conversione completata! Generati 2 Marker (Inizio/Fine) e la linea del tracciato con " & trkPoints.Count & " punti.")

        Catch ex As Exception
            MessageBox.Show("Errore durante la creazione del GeoJSON: " & ex.Message)
            ' Rethrows with the original stack trace after the message box.
            Throw
        End Try
    End Sub

End Class

''' <summary>
''' GeoJSON FeatureCollection scritta da ConvertGpxToJsonWithMarkers.
''' </summary>
Public Class GMapDataOutput
    ''' <summary>
    ''' Defaults to the GeoJSON type name, so callers never set it.
    ''' </summary>
    Public Property type As String = "FeatureCollection"
    ''' <summary>
    ''' Created empty, so the serialized output has a features array even when no points were found.
    ''' </summary>
    Public Property features As New List(Of GMapFeature)
End Class

''' <summary>
''' One GeoJSON feature; type keeps its default, and geometry and properties are set by the
''' converter.
''' </summary>
Public Class GMapFeature
    Public Property type As String = "Feature"
    Public Property geometry As GMapGeometry
    Public Property properties As GMapProperties
End Class

''' <summary>
''' coordinates: [lon, lat] per un punto, una lista di [lon, lat] per una linea.
''' </summary>
Public Class GMapGeometry
    Public Property type As String
    ''' <summary>
    ''' Typed as Object so one property can hold a List(Of Double) or a List(Of List(Of Double));
    ''' Json.NET writes the runtime type.
    ''' </summary>
    Public Property coordinates As Object
End Class

''' <summary>
''' Written as the feature's properties object, with name set to Inizio, Fine or Tracciato.
''' </summary>
Public Class GMapProperties
    Public Property name As String
    Public Property description As String
End Class
