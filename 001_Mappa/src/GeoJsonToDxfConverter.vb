Imports System.IO
Imports Newtonsoft.Json.Linq
Imports GMap.NET.WindowsForms
Imports GMap.NET

''' <summary>
''' Only its two properties are shown; nothing here reads or writes it.
''' </summary>
Public Class GeometryData
    Public Property Type As String
    Public Property Coordinates As List(Of Double)
End Class
''' <summary>
''' Map marker that stretches a bitmap from its own position (one corner) to EndPosition (the
''' opposite corner). The bitmap is held by reference and never disposed here, so the caller keeps
''' ownership of it.
''' </summary>
Public Class GMapImageOverlay
    Inherits GMap.NET.WindowsForms.GMapMarker

    Public Property EndPosition As GMap.NET.PointLatLng

    Public Property OverlayImage As Bitmap

    Private _mapControl As GMapControl

    Public Sub New(startPos As GMap.NET.PointLatLng,
                   endPos As GMap.NET.PointLatLng, img As Bitmap, map As GMapControl)
        MyBase.New(startPos)
        EndPosition = endPos
        OverlayImage = img
        _mapControl = map
        ' This size is only a placeholder until the first render. OnRender recomputes it every
        ' time because the pixel span between the two corners changes with zoom and pan.
        Me.Size = New Size(1, 1)
    End Sub

    Public Overrides Sub OnRender(g As Graphics)

        ' With no image or no map control the marker draws nothing and keeps its previous size.
        If OverlayImage Is Nothing OrElse _mapControl Is Nothing Then
            Return
        End If


        Dim localEndPoint As GMap.NET.GPoint = _mapControl.FromLatLngToLocal(EndPosition)

        ' The pixel span is the end corner minus the marker's own local position. For example, a
        ' start at (100, 50) and an end at (400, 250) give 300 x 200. The result is negative when
        ' the end corner lies left of or above the start.
        Dim width As Integer = CInt(localEndPoint.X) - LocalPosition.X
        Dim height As Integer = CInt(localEndPoint.Y) - LocalPosition.Y

        ' Size must be non-negative, so the absolute span is stored even when width or height is
        ' negative.
        Me.Size = New Size(Math.Abs(width), Math.Abs(height))

        g.DrawImage(OverlayImage, LocalPosition.X, LocalPosition.Y, width, height)

    End Sub
End Class
''' <summary>
''' Writes a minimal DXF by hand as group-code/value line pairs. Every code line must be followed by
''' exactly one value line, or all later entities are misread.
''' </summary>
Module GeoJsonToDxfConverter
    ''' <summary>
    ''' Equatorial radius. One degree of arc is about 6378137 * pi / 180 = 111,319.5 m.
    ''' </summary>
    Private Const EarthRadius As Double = 6378137.0 'Raggio della Terra in metri (WGS84)

    ''' <summary>
    ''' Reads the GeoJSON in two passes: one finds the projection centre, the next writes the
    ''' entities. Every exception is caught and shown in a message box, not rethrown. If the failure
    ''' happens after the writer opened, a partly written DXF can be left on disk.
    ''' </summary>
    Sub dxf_converti(geoJsonFilePath As String, dxfFilePath As String)
        Try
            ' Legge il file GeoJSON
            Dim geoJsonContent As String = File.ReadAllText(geoJsonFilePath)
            Dim jsonObject As JObject = JObject.Parse(geoJsonContent)
            ' A "features" value that is not an array fails this conversion and ends in the error
            ' message box. Only a missing key reaches the check below.
            Dim features As JArray = jsonObject("features")

            ' This case is reported on the console only. No message box is shown and no file is
            ' created.
            If features Is Nothing Then
                Console.WriteLine("Il file JSON non contiene un array 'features' valido.")
                Return
            End If

            ' Determina il punto di riferimento (da utilizzare come origine)

            ' Conteggio per calcolare il centroide
            Dim sumLon As Double = 0
            Dim sumLat As Double = 0
            Dim pointCount As Integer = 0

            ' Prima passata: calcola il centroide
            For Each feature As JObject In features
                Dim geometry As JObject = feature("geometry")

                If geometry Is Nothing Then Continue For

                ' Upper-casing makes the type match case-insensitive. A missing "type" gives
                ' Nothing, which matches no branch.
                Dim geomType As String = geometry("type")?.ToString().ToUpper()
                Dim coordinates As JArray = geometry("coordinates")

                If coordinates Is Nothing Then Continue For

                ' Only POINT and LINESTRING feed the centre. A file that holds only polygons falls
                ' back to the fixed default centre.
                If geomType = "POINT" Then
                    ' Per punti, aggiungi al conteggio del centroide
                    Dim lon As Double = coordinates(0).Value(Of Double)()
                    Dim lat As Double = coordinates(1).Value(Of Double)()

                    sumLon += lon
                    sumLat += lat
                    pointCount += 1

                ElseIf geomType = "LINESTRING" Then
                    ' Per linee, aggiungi tutti i punti al conteggio
                    For Each point As JArray In coordinates
                        Dim lon As Double = point(0).Value(Of Double)()
                        Dim lat As Double = point(1).Value(Of Double)()

                        sumLon += lon
                        sumLat += lat
                        pointCount += 1
                    Next

                End If

            Next

            ' Calcola il centroide come punto di riferimento
            Dim centerLon As Double
            Dim centerLat As Double

            ' The same centre must be passed to every conversion in the second pass. Otherwise
            ' points, lines and polygons would not line up.
            If pointCount > 0 Then
                centerLon = sumLon / pointCount
                centerLat = sumLat / pointCount
            Else
                ' Valori predefiniti se non ci sono punti
                centerLon = 12.5
                centerLat = 42
            End If

            ' Seconda passata: genera il file DXF usando coordinate cartesiane
            Using writer As New StreamWriter(dxfFilePath, False, System.Text.Encoding.GetEncoding("Windows-1252"))
                ' Scrive l'intestazione del file DXF
                writer.WriteLine("0")
                writer.WriteLine("SECTION")
                writer.WriteLine("2")
                writer.WriteLine("HEADER")

                writer.WriteLine("9")
                writer.WriteLine("$PDMODE")
                writer.WriteLine("70")
                writer.WriteLine("34")

                writer.WriteLine("9")
                writer.WriteLine("$PDSIZE")
                writer.WriteLine("40")
                writer.WriteLine("5.0")

                writer.WriteLine("0")
                writer.WriteLine("ENDSEC")

                ' Sezione TABLES per i layer
                writer.WriteLine("0")
                writer.WriteLine("SECTION")
                writer.WriteLine("2")
                writer.WriteLine("TABLES")

                ' Definizione dei layer
                writer.WriteLine("0")
                writer.WriteLine("TABLE")
                writer.WriteLine("2")
                writer.WriteLine("LAYER")
                ' The table's entry count must match the eight LAYER records written below.
                writer.WriteLine("70")
                writer.WriteLine("8") ' Numero di layer

                ' Layer 0 (predefinito)
                writer.WriteLine("0")
                writer.WriteLine("LAYER")
                writer.WriteLine("2")
                writer.WriteLine("0")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("62")
                writer.WriteLine("7") ' Bianco
                writer.WriteLine("6")
                writer.WriteLine("Continuous")

                ' Layer PUNTO
                writer.WriteLine("0")
                writer.WriteLine("LAYER")
                writer.WriteLine("2")
                writer.WriteLine("PUNTO")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("62")
                writer.WriteLine("1") ' Rosso
                writer.WriteLine("6")
                writer.WriteLine("Continuous")

                ' Layer testo punti
                writer.WriteLine("0")
                writer.WriteLine("LAYER")
                writer.WriteLine("2")
                writer.WriteLine("TESTI_PUNTO")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("62")
                writer.WriteLine("2")
                writer.WriteLine("6")
                writer.WriteLine("Continuous")

                ' Layer LINEA
                writer.WriteLine("0")
                writer.WriteLine("LAYER")
                writer.WriteLine("2")
                writer.WriteLine("LINEA")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("62")
                writer.WriteLine("3")
                writer.WriteLine("6")
                writer.WriteLine("Continuous")

                writer.WriteLine("0")
                writer.WriteLine("LAYER")
                writer.WriteLine("2")
                writer.WriteLine("TESTO_LINEA")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("62")
                writer.WriteLine("4")
                writer.WriteLine("6")
                writer.WriteLine("Continuous")

                ' Layer POLIGONO
                writer.WriteLine("0")
                writer.WriteLine("LAYER")
                writer.WriteLine("2")
                writer.WriteLine("POLIGONO")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("62")
                writer.WriteLine("5")
                writer.WriteLine("6")
                writer.WriteLine("Continuous")

                ' Layer testo poligoni
                writer.WriteLine("0")
                writer.WriteLine("LAYER")
                writer.WriteLine("2")
                writer.WriteLine("TESTI_POLIGONO")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("62")
                writer.WriteLine("6")
                writer.WriteLine("6")
                writer.WriteLine("Continuous")

                ' Layer INQUADRAMENTO
                writer.WriteLine("0")
                writer.WriteLine("LAYER")
                writer.WriteLine("2")
                writer.WriteLine("INQUADRAMENTO")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("62")
                writer.WriteLine("40")
                writer.WriteLine("6")
                writer.WriteLine("Continuous")

                writer.WriteLine("0")
                writer.WriteLine("ENDTAB")

                writer.WriteLine("0")
                writer.WriteLine("ENDSEC")

                writer.WriteLine("0")
                writer.WriteLine("SECTION")
                writer.WriteLine("2")
                writer.WriteLine("ENTITIES")

                ' Inizializza le variabili per tenere traccia dell'inquadramento
                Dim minX As Double = Double.MaxValue
                Dim minY As Double = Double.MaxValue
                Dim maxX As Double = Double.MinValue
                Dim maxY As Double = Double.MinValue

                For Each feature As JObject In features
                    ' Ottiene la geometria e le proprietà
                    Dim geometry As JObject = feature("geometry")
                    Dim properties As JObject = feature("properties")

                    If geometry Is Nothing Then Continue For

                    Dim geomType As String = geometry("type")?.ToString().ToUpper()
                    Dim coordinates As JArray = geometry("coordinates")

                    If coordinates Is Nothing Then Continue For

                    ' Ottiene il nome del punto/linea/poligono dalle proprietà
                    Dim name As String = Nothing

                    If properties IsNot Nothing Then
                        ' The first key present wins, in the order name, nome, text, id. A key
                        ' that is present with a JSON null still wins and gives an empty name, so
                        ' no label is written.
                        If properties("name") IsNot Nothing Then
                            name = properties("name").ToString()
                        ElseIf properties("nome") IsNot Nothing Then
                            name = properties("nome").ToString()  ' Aggiunta nome italiano
                        ElseIf properties("text") IsNot Nothing Then
                            name = properties("text").ToString()  ' Alcuni possono usare "text" per il nome
                        ElseIf properties("id") IsNot Nothing Then
                            name = properties("id").ToString()    ' Usa l'ID come fallback
                        Else
                            ' Cerca qualsiasi proprietà che potrebbe contenere il nome
                            For Each prop In properties.Properties()
                                If prop.Value.Type = JTokenType.String OrElse prop.Value.Type = JTokenType.Integer Then
                                    name = prop.Value.ToString()
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    ' Assicura che il testo sia valido per DXF
                    name = CleanDxfText(name)

                    ' Processa il punto, linea o poligono
                    If geomType = "POINT" Then
                        ' Coordinate geografiche
                        Dim lon As Double = coordinates(0).Value(Of Double)()
                        Dim lat As Double = coordinates(1).Value(Of Double)()

                        ' Verifica se le coordinate sono nulle (0,0) - per evitare punti alla foce
                        If lon = 0 AndAlso lat = 0 Then
                            Continue For
                        End If

                        ' Conversione in coordinate cartesiane
                        Dim x As Double = ConvertToCartesianX(lon, centerLon, centerLat)
                        Dim y As Double = ConvertToCartesianY(lat, centerLat)

                        ' Aggiorna i limiti dell'inquadramento
                        If x < minX Then minX = x
                        If x > maxX Then maxX = x
                        If y < minY Then minY = y
                        If y > maxY Then maxY = y

                        ' Scrive il punto nel file DXF con coordinate cartesiane
                        writer.WriteLine("0")
                        writer.WriteLine("POINT")
                        writer.WriteLine("8")  ' Layer
                        writer.WriteLine("PUNTO")
                        writer.WriteLine("10")  ' X
                        writer.WriteLine(x.ToString(Globalization.CultureInfo.InvariantCulture))
                        writer.WriteLine("20")  ' Y
                        writer.WriteLine(y.ToString(Globalization.CultureInfo.InvariantCulture))


                        ' Se ha un nome, aggiunge un testo
                        If Not String.IsNullOrEmpty(name) Then
                            writer.WriteLine("0")
                            writer.WriteLine("TEXT")
                            writer.WriteLine("8")  ' Layer
                            writer.WriteLine("TESTI_PUNTO")
                            writer.WriteLine("10")  ' X
                            ' The label sits 5.8 units right of and above the point. A point at
                            ' (100, 200) puts its text at (105.8, 205.8).
                            writer.WriteLine((x + 0.8 + 5).ToString(Globalization.CultureInfo.InvariantCulture))
                            writer.WriteLine("20")  ' Y
                            writer.WriteLine((y + 0.8 + 5).ToString(Globalization.CultureInfo.InvariantCulture))
                            writer.WriteLine("40")  ' Altezza testo
                            writer.WriteLine("2.0")
                            writer.WriteLine("1")   ' Testo
                            writer.WriteLine(name)
                        End If

                    ElseIf geomType = "LINESTRING" Then

                        ' Per ogni segmento della linea
                        For i As Integer = 0 To coordinates.Count - 2
                            ' Coordinate geografiche del punto iniziale e finale del segmento
                            Dim lon1 As Double = coordinates(i)(0).Value(Of Double)()
                            Dim lat1 As Double = coordinates(i)(1).Value(Of Double)()
                            Dim lon2 As Double = coordinates(i + 1)(0).Value(Of Double)()
                            Dim lat2 As Double = coordinates(i + 1)(1).Value(Of Double)()

                            ' Verifica se le coordinate sono nulle (0,0) - per evitare linee alla foce
                            If (lon1 = 0 AndAlso lat1 = 0) OrElse (lon2 = 0 AndAlso lat2 = 0) Then
                                Continue For
                            End If

                            ' Conversione in coordinate cartesiane
                            Dim x1 As Double = ConvertToCartesianX(lon1, centerLon, centerLat)
                            Dim y1 As Double = ConvertToCartesianY(lat1, centerLat)
                            Dim x2 As Double = ConvertToCartesianX(lon2, centerLon, centerLat)
                            Dim y2 As Double = ConvertToCartesianY(lat2, centerLat)

                            ' Aggiorna i limiti dell'inquadramento
                            If x1 < minX Then minX = x1
                            If x1 > maxX Then maxX = x1
                            If y1 < minY Then minY = y1
                            If y1 > maxY Then maxY = y1
                            If x2 < minX Then minX = x2
                            If x2 > maxX Then maxX = x2
                            If y2 < minY Then minY = y2
                            If y2 > maxY Then maxY = y2

                            ' Scrive il segmento di linea nel file DXF
                            writer.WriteLine("0")
                            writer.WriteLine("LINE")
                            writer.WriteLine("8")  ' Layer
                            writer.WriteLine("LINEA")
                            writer.WriteLine("10")  ' X1
                            writer.WriteLine(x1.ToString(Globalization.CultureInfo.InvariantCulture))
                            writer.WriteLine("20")  ' Y1
                            writer.WriteLine(y1.ToString(Globalization.CultureInfo.InvariantCulture))
                            writer.WriteLine("11")  ' X2
                            writer.WriteLine(x2.ToString(Globalization.CultureInfo.InvariantCulture))
                            writer.WriteLine("21")  ' Y2
                            writer.WriteLine(y2.ToString(Globalization.CultureInfo.InvariantCulture))

                            ' Se ha un nome, aggiunge un testo orientato nella direzione della linea
                            If Not String.IsNullOrEmpty(name) Then
                                ' Calcola il punto medio del segmento per posizionare il testo
                                Dim midX As Double = (x1 + x2) / 2
                                Dim midY As Double = (y1 + y2) / 2

                                ' Calcola l'angolo della linea per orientare il testo
                                Dim dx As Double = x2 - x1
                                Dim dy As Double = y2 - y1
                                ' Atan2 covers vertical segments (dx = 0) without dividing by
                                ' zero.
                                Dim angle As Double = Math.Atan2(dy, dx)
                                ' Converte l'angolo da radianti a gradi per DXF
                                Dim angleDegrees As Double = angle * (180.0 / Math.PI)


                                ' Normalizza l'angolo tra -90 e 90 gradi per la leggibilità
                                If angleDegrees > 90 Then
                                    angleDegrees -= 180
                                ElseIf angleDegrees < -90 Then
                                    angleDegrees += 180
                                End If

                                writer.WriteLine("0")
                                writer.WriteLine("TEXT")
                                writer.WriteLine("8")  ' Layer
                                writer.WriteLine("TESTO_LINEA")
                                writer.WriteLine("10")  ' X
                                writer.WriteLine((midX + 5).ToString(Globalization.CultureInfo.InvariantCulture))
                                writer.WriteLine("20")  ' Y
                                writer.WriteLine(midY.ToString(Globalization.CultureInfo.InvariantCulture))
                                writer.WriteLine("40")  ' Altezza testo
                                writer.WriteLine("3.0")
                                writer.WriteLine("1")   ' Testo
                                writer.WriteLine(name)
                                writer.WriteLine("50")  ' Rotazione testo
                                writer.WriteLine(angleDegrees.ToString(Globalization.CultureInfo.InvariantCulture))
                                ' With non-default 72/73 alignment, CAD programs place the text by
                                ' the 11/21 point. That point must therefore equal the 10/20
                                ' point, both shifted 5 in X.
                                writer.WriteLine("72")
                                writer.WriteLine("1")   ' Allineamento orizzontale (1 = centrato)
                                writer.WriteLine("11")  ' X secondario allineamento
                                writer.WriteLine((midX + 5).ToString(Globalization.CultureInfo.InvariantCulture))
                                writer.WriteLine("21")  ' Y secondario allineamento
                                writer.WriteLine(midY.ToString(Globalization.CultureInfo.InvariantCulture))
                                writer.WriteLine("73")
                                writer.WriteLine("2")   ' Allineamento verticale (2 = centrato)
                            End If
                        Next

                    ElseIf geomType = "POLYGON" Then
                        ' Coordinate per POLYGON è un array di array di coordinate (anello esterno e eventuali buchi)
                        ' La prima serie di coordinate è l'anello esterno, le successive sono i "buchi"

                        ' Per ogni anello (esterno e buchi)
                        For ringIndex As Integer = 0 To coordinates.Count - 1
                            Dim ring As JArray = coordinates(ringIndex)

                            ' Verifica che l'anello sia valido (almeno 3 punti)
                            If ring Is Nothing OrElse ring.Count < 3 Then
                                Continue For
                            End If

                            ' Calcola il centroide approssimativo per posizionare il testo
                            Dim ringSumX As Double = 0
                            Dim ringSumY As Double = 0
                            Dim ringPointCount As Integer = 0

                            ' Controlla se il poligono è chiuso (primo e ultimo punto uguali)
                            Dim isClosed As Boolean = False
                            If ring.Count > 1 Then
                                Dim firstLon As Double = ring(0)(0).Value(Of Double)()
                                Dim firstLat As Double = ring(0)(1).Value(Of Double)()
                                Dim lastLon As Double = ring(ring.Count - 1)(0).Value(Of Double)()
                                Dim lastLat As Double = ring(ring.Count - 1)(1).Value(Of Double)()

                                If firstLon = lastLon AndAlso firstLat = lastLat Then
                                    isClosed = True
                                End If
                            End If

                            ' Quanti punti processare (se chiuso, non processiamo l'ultimo punto)
                            Dim pointsToProcess As Integer = If(isClosed, ring.Count - 2, ring.Count - 1)

                            ' Conta i punti validi
                            Dim validPoints As Integer = 0
                            For i As Integer = 0 To pointsToProcess
                                Dim lon As Double = ring(i)(0).Value(Of Double)()
                                Dim lat As Double = ring(i)(1).Value(Of Double)()

                                ' Verifica se le coordinate sono nulle (0,0) - salta i punti nulli
                                If lon = 0 AndAlso lat = 0 Then
                                    Continue For
                                End If

                                validPoints += 1
                            Next

                            If validPoints < 2 Then
                                Continue For
                            End If

                            ' Scrive il poligono nel file DXF usando LWPOLYLINE
                            writer.WriteLine("0")
                            writer.WriteLine("LWPOLYLINE")  ' Polilinea leggera, più efficiente per i poligoni
                            writer.WriteLine("8")  ' Layer
                            writer.WriteLine("POLIGONO")
                            writer.WriteLine("90")  ' Numero di vertici
                            writer.WriteLine(validPoints.ToString())
                            writer.WriteLine("70")  ' 1 = polilinea chiusa
                            writer.WriteLine("1")

                            ' Constant polyline width of 2 drawing units.
                            writer.WriteLine("43")
                            writer.WriteLine("2.0")

                            ' Scrive i vertici del poligono
                            For i As Integer = 0 To pointsToProcess
                                Dim lon As Double = ring(i)(0).Value(Of Double)()
                                Dim lat As Double = ring(i)(1).Value(Of Double)()

                                If lon = 0 AndAlso lat = 0 Then
                                    Continue For
                                End If

                                Dim x As Double = ConvertToCartesianX(lon, centerLon, centerLat)
                                Dim y As Double = ConvertToCartesianY(lat, centerLat)

                                ' Aggiorna i limiti dell'inquadramento
                                If x < minX Then minX = x
                                If x > maxX Then maxX = x
                                If y < minY Then minY = y
                                If y > maxY Then maxY = y

                                ' Aggiorna per il centroide
                                ringSumX += x
                                ringSumY += y
                                ringPointCount += 1

                                ' Scrive le coordinate del vertice
                                writer.WriteLine("10")  ' X
                                writer.WriteLine(x.ToString(Globalization.CultureInfo.InvariantCulture))
                                writer.WriteLine("20")  ' Y
                                writer.WriteLine(y.ToString(Globalization.CultureInfo.InvariantCulture))

                            Next

                            ' Se è l'anello esterno e c'è un nome, aggiunge un testo al centroide
                            If ringIndex = 0 AndAlso Not String.IsNullOrEmpty(name) AndAlso ringPointCount > 0 Then
                                ' Calcola il centroide approssimativo per l'anello
                                Dim ringCenterX As Double = ringSumX / ringPointCount
                                Dim ringCenterY As Double = ringSumY / ringPointCount

                                ' Aggiunge il testo all'interno del poligono
                                writer.WriteLine("0")
                                writer.WriteLine("TEXT")
                                writer.WriteLine("8")  ' Layer
                                writer.WriteLine("TESTI_POLIGONO")
                                writer.WriteLine("10")  ' X
                                writer.WriteLine(ringCenterX.ToString(Globalization.CultureInfo.InvariantCulture))
                                writer.WriteLine("20")  ' Y
                                writer.WriteLine(ringCenterY.ToString(Globalization.CultureInfo.InvariantCulture))
                                writer.WriteLine("40")  ' Altezza testo
                                writer.WriteLine("4.0")
                                writer.WriteLine("1")   ' Testo
                                writer.WriteLine(name)
                                writer.WriteLine("72")
                                writer.WriteLine("1")   ' Allineamento orizzontale (1 = centrato)
                                writer.WriteLine("11")  ' X secondario allineamento
                                writer.WriteLine(ringCenterX.ToString(Globalization.CultureInfo.InvariantCulture))
                                writer.WriteLine("21")  ' Y secondario allineamento
                                writer.WriteLine(ringCenterY.ToString(Globalization.CultureInfo.InvariantCulture))
                                writer.WriteLine("73")
                                writer.WriteLine("2")   ' Allineamento verticale (2 = centrato)

                            End If
                        Next
                    End If
                Next

                ' Aggiunge un rettangolo perimetrale intorno a tutti gli elementi
                If minX <> Double.MaxValue AndAlso minY <> Double.MaxValue Then
                    ' Aggiunge un po' di margine
                    Dim width = maxX - minX
                    Dim height = maxY - minY
                    ' The margin is 5% of the larger side. Bounds of 200 x 80 give a margin of 10,
                    ' so the frame spans 220 x 100.
                    Dim margin = Math.Max(width, height) * 0.05 ' 5% di margine
                    ' A single point, or several identical ones, gives zero extent. The fixed
                    ' margin of 10 keeps the frame from collapsing to a dot.
                    If margin = 0 Then margin = 10 ' Margine minimo se l'inquadramento è nullo

                    minX -= margin
                    minY -= margin
                    maxX += margin
                    maxY += margin

                    ' Disegna il rettangolo
                    writer.WriteLine("0")
                    writer.WriteLine("LWPOLYLINE")
                    writer.WriteLine("8")  ' Layer
                    writer.WriteLine("INQUADRAMENTO")
                    writer.WriteLine("90")  ' Numero di vertici
                    writer.WriteLine("4")
                    writer.WriteLine("70")  ' Chiuso
                    writer.WriteLine("1")
                    ' The frame is drawn thicker than the polygons (6 against 2).
                    writer.WriteLine("43")
                    writer.WriteLine("6.0")
                    ' Primo vertice (min, min)
                    writer.WriteLine("10")
                    writer.WriteLine(minX.ToString(Globalization.CultureInfo.InvariantCulture))
                    writer.WriteLine("20")
                    writer.WriteLine(minY.ToString(Globalization.CultureInfo.InvariantCulture))
                    ' Secondo vertice (max, min)
                    writer.WriteLine("10")
                    writer.WriteLine(maxX.ToString(Globalization.CultureInfo.InvariantCulture))
                    writer.WriteLine("20")
                    writer.WriteLine(minY.ToString(Globalization.CultureInfo.InvariantCulture))
                    ' Terzo vertice (max, max)
                    writer.WriteLine("10")
                    writer.WriteLine(maxX.ToString(Globalization.CultureInfo.InvariantCulture))
                    writer.WriteLine("20")
                    writer.WriteLine(maxY.ToString(Globalization.CultureInfo.InvariantCulture))
                    ' Quarto vertice (min, max)
                    writer.WriteLine("10")
                    writer.WriteLine(minX.ToString(Globalization.CultureInfo.InvariantCulture))
                    writer.WriteLine("20")
                    writer.WriteLine(maxY.ToString(Globalization.CultureInfo.InvariantCulture))
                End If

                ' Chiude il file DXF
                writer.WriteLine("0")
                writer.WriteLine("ENDSEC")
                writer.WriteLine("0")
                writer.WriteLine("EOF")
            End Using

            MessageBox.Show("Conversione completata con successo!")

        Catch ex As Exception
            MessageBox.Show("Errore durante la conversione: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Makes a label safe for a single DXF value line. Null or empty input returns an empty string,
    ''' which callers treat as no label.
    ''' </summary>
    Private Function CleanDxfText(input As String) As String
        If String.IsNullOrEmpty(input) Then
            Return String.Empty
        End If

        ' Sostituisce caratteri problematici per DXF
        Dim cleanedText As String = input.Replace(Environment.NewLine, " ").Replace(vbLf, " ").Replace(vbCr, " ")

        ' Rimuove tabs
        cleanedText = cleanedText.Replace(vbTab, " ")

        ' DXF ha limiti sulla lunghezza del testo
        If cleanedText.Length > 250 Then
            cleanedText = cleanedText.Substring(0, 247) & "..."
        End If

        Return cleanedText.Trim()
    End Function

    ''' <summary>
    ''' Equirectangular approximation: east-west metres from the centre, scaled by cos(centre
    ''' latitude). At a centre latitude of 60, one degree of longitude gives 111,319.5 * 0.5 =
    ''' 55,660 m. The error grows with distance from the centre.
    ''' </summary>
    Private Function ConvertToCartesianX(longitude As Double, centerLon As Double, centerLat As Double) As Double
        ' Calcolo semplificato
        ' Usa centerLat per correggere la scala longitudinale in base alla latitudine
        Dim radLat As Double = centerLat * Math.PI / 180
        Dim radLon As Double = (longitude - centerLon) * Math.PI / 180

        ' Correzione scala longitudinale basata sulla latitudine
        Dim scaleCorrection As Double = Math.Cos(radLat)

        Return EarthRadius * radLon * scaleCorrection
    End Function

    ''' <summary>
    ''' North-south metres from the centre latitude. 0.001 degrees gives about 111.3 m.
    ''' </summary>
    Private Function ConvertToCartesianY(latitude As Double, centerLat As Double) As Double
        ' Calcolo semplificato
        Dim radLat As Double = (latitude - centerLat) * Math.PI / 180

        Return EarthRadius * radLat
    End Function
End Module
