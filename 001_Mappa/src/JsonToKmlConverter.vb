' Exports map features read from an arbitrary JSON file as a KML document. ConvertJsonToKml parses
' the whole file and lets the recursive TrovaElementiGeometrici collect every object that carries
' both a type and coordinates. It then writes one Placemark per collected object inside a single
' Document. Type, name, description and coordinates are each looked up under several alternative
' keys, so GeoJSON features, bare geometries and objects with capitalised keys are all accepted.
' Any failure, from reading to writing, is shown in a message box instead of being thrown to the
' caller.
Imports System.Xml
Imports Newtonsoft.Json.Linq
Module JsonToKmlConverter


    Public Sub ConvertJsonToKml(ByVal jsonFilePath As String, ByVal kmlFilePath As String)
        ' The whole conversion sits in one Try, so a missing file, invalid JSON or a write error
        ' all end in the message box at the bottom and the call returns normally.
        Try
            ' Legge il contenuto del file JSON
            Dim jsonContent As String = System.IO.File.ReadAllText(jsonFilePath)
            ' Carica l'intero file JSON in un oggetto JToken
            Dim rootToken As JToken = JToken.Parse(jsonContent)

            ' Crea le impostazioni per il writer XML per garantire una formattazione corretta
            Dim settings As New System.Xml.XmlWriterSettings()
            settings.Indent = True
            settings.IndentChars = "    " ' Quattro spazi per ogni livello di indentazione

            ' Crea un XmlWriter e scrive la struttura base del documento KML
            Using writer As XmlWriter = XmlWriter.Create(kmlFilePath, settings)
                writer.WriteStartDocument()
                writer.WriteStartElement("kml", "http://www.opengis.net/kml/2.2")
                writer.WriteStartElement("Document")
                writer.WriteStartElement("name")
                writer.WriteString("Esportazione Elementi GMap")
                writer.WriteEndElement()

                ' Every matching object is collected before the first Placemark is written, so the
                ' Placemark order follows the order in which the recursive search meets the
                ' objects in the JSON.
                Dim allFeatures As New List(Of JToken)()
                TrovaElementiGeometrici(rootToken, allFeatures)

                For Each feature As JToken In allFeatures
                    ' Individua la proprietà del tipo; supporta: "type", "Type", oppure geometry.type
                    Dim typeToken As JToken = feature.SelectToken("geometry.type")
                    ' The fallback order matches the checks in TrovaElementiGeometrici, so for a
                    ' collected object one of the three paths exists and typeToken is not Nothing
                    ' here. For a GeoJSON Feature both geometry.type and type exist, and
                    ' geometry.type is tried first, so a Feature with a Polygon geometry yields
                    ' "polygon" rather than "feature".
                    If typeToken Is Nothing Then
                        typeToken = feature.SelectToken("type")
                    End If
                    If typeToken Is Nothing Then
                        typeToken = feature.SelectToken("Type")
                    End If
                    ' Lower-casing makes the Select Case below case-insensitive: "Polygon",
                    ' "POLYGON" and "polygon" all reach the same branch.
                    Dim featureType As String = typeToken.ToString().ToLower()
                    ' Cerca il nome: se c'è "properties" e contiene "name" usalo; altrimenti cerca "name" o "Name"
                    Dim propToken As JToken = feature.SelectToken("properties")
                    ' Default name used when none of properties.name, name or Name is present;
                    ' properties.name wins when several exist.
                    Dim featureName As String = "Elemento Senza Nome"
                    Dim featureTooltips As String = ""
                    If propToken IsNot Nothing AndAlso propToken.SelectToken("name") IsNot Nothing Then
                        featureName = propToken.SelectToken("name").ToString()
                    ElseIf feature.SelectToken("name") IsNot Nothing Then
                        featureName = feature.SelectToken("name").ToString()
                    ElseIf feature.SelectToken("Name") IsNot Nothing Then
                        featureName = feature.SelectToken("Name").ToString()
                    End If

                    ' Cerca la proprieta "tooltips" nell'oggetto "properties", usa un controllo null safe
                    If propToken IsNot Nothing Then
                        ' Within properties the keys tooltip, tooltips and description are tried
                        ' in that order, and the first key present is used even if its text is
                        ' empty.
                        Dim ttTokenProp As JToken = propToken.SelectToken("tooltip")
                        If ttTokenProp Is Nothing Then
                            ttTokenProp = propToken.SelectToken("tooltips")
                        End If
                        If ttTokenProp Is Nothing Then
                            ttTokenProp = propToken.SelectToken("description")
                        End If
                        If ttTokenProp IsNot Nothing Then
                            featureTooltips = ttTokenProp.ToString()
                        End If
                    End If

                    ' Se non trovato nell'oggetto properties, cerca direttamente nella root del feature.
                    If String.IsNullOrEmpty(featureTooltips) Then
                        ' The root of the feature is searched with the same three keys whenever
                        ' properties gave no text, including when properties held an empty string.
                        Dim ttToken As JToken = feature.SelectToken("tooltip")
                        If ttToken Is Nothing Then
                            ttToken = feature.SelectToken("tooltips")
                        End If
                        If ttToken Is Nothing Then
                            ttToken = feature.SelectToken("description")
                        End If
                        If ttToken IsNot Nothing Then
                            featureTooltips = ttToken.ToString()
                        End If
                    End If


                    ' Cerca la lista di coordinate: geometry.coordinates, "coordinates" o "Coordinates"
                    Dim coordsToken As JToken = feature.SelectToken("geometry.coordinates")
                    If coordsToken Is Nothing Then
                        coordsToken = feature.SelectToken("coordinates")
                    End If
                    If coordsToken Is Nothing Then
                        coordsToken = feature.SelectToken("Coordinates")
                    End If

                    ' An object whose coordinates are absent or an empty array is skipped
                    ' entirely, so no empty Placemark is written for it.
                    If coordsToken Is Nothing OrElse Not coordsToken.HasValues Then
                        Continue For
                    End If

                    ' Every other object gets a Placemark, even when its type matches none of the
                    ' cases below.
                    writer.WriteStartElement("Placemark")
                    writer.WriteStartElement("name")
                    writer.WriteString(featureName)
                    writer.WriteEndElement() ' name

                    ' LOgica di writer per tooltips
                    If Not String.IsNullOrEmpty(featureTooltips) Then
                        writer.WriteStartElement("description")
                        writer.WriteString(featureTooltips)
                        writer.WriteEndElement()
                    End If

                    Select Case featureType
                        Case "polygon"
                            writer.WriteStartElement("Polygon")
                            writer.WriteStartElement("outerBoundaryIs")
                            writer.WriteStartElement("LinearRing")
                            writer.WriteStartElement("coordinates")
                            ' Se le coordinate provengono da un poligono nidificato (ad esempio [[ [lon,lat], ... ]]), usa il primo anello.
                            Dim coordArray As JToken = coordsToken
                            ' Tells GeoJSON ring nesting from a flat list. With
                            ' [[[12,41],[13,41],[13,42]]] the first element is a ring whose first
                            ' element is itself a pair, so the ring is used. With
                            ' [[12,41],[13,41],[13,42]] the first element's first element is the
                            ' number 12, which has no values, so the list is used as it is. Only
                            ' the first ring is taken, so inner rings (holes) are not exported.
                            If coordsToken.HasValues AndAlso coordsToken(0).HasValues AndAlso coordsToken(0)(0).HasValues Then
                                coordArray = coordsToken(0)
                            End If
                            Dim polyCoordList As New List(Of String)()
                            For Each point As JToken In coordArray
                                If point.Count >= 2 Then
                                    ' KML wants lon,lat,alt with a dot as the decimal separator.
                                    ' The replace turns text such as 12,5 into 12.5, and the
                                    ' altitude is fixed at 0. Entries with fewer than two values
                                    ' are dropped silently.
                                    Dim lon As String = point(0).ToString().Replace(",", ".")
                                    Dim lat As String = point(1).ToString().Replace(",", ".")
                                    polyCoordList.Add($"{lon},{lat},0")
                                End If
                            Next
                            ' Tuples are joined with single spaces, for example "12,41,0 13,41,0
                            ' 13,42,0".
                            writer.WriteString(String.Join(" ", polyCoordList))
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                        ' All three line type names map to a KML LineString. The coordinates are
                        ' read as a flat list of [lon, lat] pairs, with no ring unwrapping as in
                        ' the polygon branch.
                        Case "linestring", "polyline", "route"
                            writer.WriteStartElement("LineString")
                            writer.WriteStartElement("coordinates")
                            Dim lineCoordList As New List(Of String)()
                            For Each point As JToken In coordsToken
                                If point.Count >= 2 Then
                                    Dim lon As String = point(0).ToString().Replace(",", ".")
                                    Dim lat As String = point(1).ToString().Replace(",", ".")
                                    lineCoordList.Add($"{lon},{lat},0")
                                End If
                            Next
                            writer.WriteString(String.Join(" ", lineCoordList))
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                        Case "point", "marker"
                            writer.WriteStartElement("Point")
                            writer.WriteStartElement("coordinates")
                            ' A point's coordinates are a single [lon, lat] pair. With fewer than
                            ' two values the coordinates element is still written, but empty.
                            If coordsToken.Count >= 2 Then
                                Dim lon As String = coordsToken(0).ToString().Replace(",", ".")
                                Dim lat As String = coordsToken(1).ToString().Replace(",", ".")
                                writer.WriteString($"{lon},{lat},0")
                            End If
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                        ' Any other type, such as multipolygon, writes no geometry, leaving a
                        ' Placemark with only a name and possibly a description.
                        Case Else
                    End Select
                    writer.WriteEndElement() ' Placemark
                Next

                ' The closing calls mirror the opening order, closing Document and then kml.
                writer.WriteEndElement() ' Document
                writer.WriteEndElement() ' kml
                writer.WriteEndDocument()
            End Using
            ' Reached only after the Using block has closed the writer, so the file is complete
            ' when the success message appears.
            MsgBox("Esportazione file KML completata con successo!", vbInformation + vbOKOnly, "File Google My Maps")
        Catch ex As Exception
            MessageBox.Show("Errore durante l'esportazione: " & ex.Message)
        End Try
    End Sub
    ' Funzione ricorsiva per trovare oggetti che rappresentano elementi geometrici.
    ' Controlla se un oggetto possiede (in qualche formato) sia la proprieta "type"
    ' che quella "coordinates"
    Private Sub TrovaElementiGeometrici(token As JToken, ByRef risultati As List(Of JToken))
        If token Is Nothing Then Return

        ' Se l'oggetto e di tipo JObject, verifica se ha sia un tipo che coordinate
        If token.Type = JTokenType.Object Then
            ' A key counts as present whenever SelectToken finds it, even if its value is null or
            ' empty.
            Dim hasType As Boolean = (token.SelectToken("geometry.type") IsNot Nothing OrElse
                                  token.SelectToken("type") IsNot Nothing OrElse
                                  token.SelectToken("Type") IsNot Nothing)
            Dim hasCoords As Boolean = (token.SelectToken("geometry.coordinates") IsNot Nothing OrElse
                                    token.SelectToken("coordinates") IsNot Nothing OrElse
                                    token.SelectToken("Coordinates") IsNot Nothing)
            If hasType AndAlso hasCoords Then
                risultati.Add(token)
                ' Stopping here keeps a matched object's own geometry from being collected a
                ' second time. For
                ' {"type":"Feature","geometry":{"type":"Point","coordinates":[12,41]}} only the
                ' Feature is added, not the inner geometry object.
                Return  ' Non cercare oltre, poiche e un nodo valido
            End If
        End If

        ' Altrimenti esplora ricorsivamente tutti i figli dell'oggetto
        For Each child In token.Children()
            ' An object's children are its properties and a property's child is its value, so the
            ' recursion reaches every nested object and array. A FeatureCollection root has a type
            ' but no coordinates, so the search descends into its features array.
            TrovaElementiGeometrici(child, risultati)
        Next
    End Sub


End Module
