Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports Foglio_mappa

Public Class StratiTests

    ''' <summary>
    ''' A box 0.1 degrees wide and high around 45N 9E.
    ''' </summary>
    Private Const Sud As Double = 44.95, Nord As Double = 45.05, Ovest As Double = 8.95, Est As Double = 9.05

    ' Crea lo strato con l'immagine del file dato, per il riquadro Sud-Nord, Ovest-Est.
    Private Shared Function CreaStrato(tipo As String, percorso As String, mappa As GMapControl) As GMapOverlay
        ' "fisso" is an overlay on its own. Every other kind is a marker or a polygon placed in a
        ' new GMapOverlay.
        If tipo = "fisso" Then Return New GMapCatastoFissoLayer("fisso", percorso, Sud, Ovest, Nord, Est)
        Dim strato As New GMapOverlay(tipo)
        Select Case tipo
            Case "fileOverlay"
                strato.Markers.Add(New GMapCatastoFileOverlay(New PointLatLng(Nord, Ovest), percorso, Sud, Ovest, Nord, Est))
            Case "fileMarker"
                ' This marker is anchored at the centre of the box (45, 9), where the others use
                ' its north-west corner. It still gets the same four bounds.
                strato.Markers.Add(New GMapCatastoFileMarker(New PointLatLng(45, 9), percorso, Sud, Ovest, Nord, Est))
            Case "immagine"
                strato.Markers.Add(New GMapImageOverlay(New PointLatLng(Nord, Ovest), New PointLatLng(Sud, Est), New Bitmap(percorso), mappa))
            Case "poligono"
                strato.Polygons.Add(New GMapTexturedPolygon(New List(Of PointLatLng) From {
                    New PointLatLng(Nord, Ovest), New PointLatLng(Nord, Est), New PointLatLng(Sud, Est), New PointLatLng(Sud, Ovest)}, "p", New Bitmap(percorso)))
        End Select
        Return strato
    End Function

    ' Disegna lo strato su una mappa di 200 x 200 pixel; restituisce l'immagine e il riquadro proiettato.
    Private Shared Function Disegna(tipo As String, percorso As String) As (Immagine As Bitmap, Riquadro As Rectangle)
        ' At zoom 10 the world is 256 × 1024 = 262144 pixels wide, so 0.1° of longitude spans
        ' about 73 px and 0.1° of latitude near 45° about 103 px. With the centre at 45.02, 8.98,
        ' the box falls at roughly left 78, top 69, right 151, bottom 172, inside the 200-pixel
        ' control with room around it.
        Dim mappa As New GMapControl With {.Size = New Size(200, 200), .BackColor = Color.White, .Zoom = 10, .Position = New PointLatLng(45.02, 8.98)}
        mappa.Overlays.Add(CreaStrato(tipo, percorso, mappa))
        ' The corners are projected with the same size, zoom and position that the drawing uses,
        ' so they match the drawn box.
        Dim nordOvest = mappa.FromLatLngToLocal(New PointLatLng(Nord, Ovest))
        Dim sudEst = mappa.FromLatLngToLocal(New PointLatLng(Sud, Est))
        Dim immagine As New Bitmap(200, 200)
        ' DrawToBitmap has the control paint itself, which renders each overlay into the bitmap.
        mappa.DrawToBitmap(immagine, New Rectangle(0, 0, 200, 200))
        ' Converting the projected corners to Integer can shift an edge by a pixel. The tests
        ' probe 3 px away from the edges to absorb this.
        Return (immagine, Rectangle.FromLTRB(CInt(nordOvest.X), CInt(nordOvest.Y), CInt(sudEst.X), CInt(sudEst.Y)))
    End Function

    Private Shared Function ImmagineBlu() As String
        Dim percorso = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
        ' A single solid colour means any pixel inside the box must be exactly blue, however the
        ' layer scales the 300 × 300 image onto the box.
        Using bmp As New Bitmap(300, 300)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.Blue)
            End Using
            bmp.Save(percorso, Imaging.ImageFormat.Png)
        End Using
        Return percorso
    End Function

    <Theory>
    <InlineData("fisso")>
    <InlineData("fileOverlay")>
    <InlineData("fileMarker")>
    <InlineData("immagine")>
    <InlineData("poligono")>
    Sub Strato_ImmagineSoloNelRiquadro(tipo As String)
        Dim disegno = Disegna(tipo, ImmagineBlu())
        Dim r = disegno.Riquadro
        Dim colore = Function(x As Integer, y As Integer) disegno.Immagine.GetPixel(x, y).ToArgb()

        ' Pixels 3 px inside the top-left and bottom-right corners must be blue. Pixels 3 px
        ' outside must still be the white background, so the image is stretched to the box and
        ' does not spill past it.
        Assert.Equal(Color.Blue.ToArgb(), colore(r.Left + 3, r.Top + 3))
        Assert.Equal(Color.Blue.ToArgb(), colore(r.Right - 3, r.Bottom - 3))
        Assert.Equal(Color.White.ToArgb(), colore(r.Left - 3, r.Top - 3))
        Assert.Equal(Color.White.ToArgb(), colore(r.Right + 3, r.Bottom + 3))
    End Sub

    <Theory>
    <InlineData("fisso")>
    <InlineData("fileOverlay")>
    <InlineData("fileMarker")>
    Sub Strato_FileMancanteNonDisegna(tipo As String)
        ' Only the three kinds that take a file path run here, because "immagine" and "poligono"
        ' open the Bitmap inside CreaStrato and a missing file would fail before any drawing.
        Dim disegno = Disegna(tipo, Path.Combine(Path.GetTempPath(), "manca.png"))
        ' The centre of the projected box, about (114, 120) with the figures above. It must stay
        ' white when the file cannot be read.
        Dim centro = disegno.Riquadro.Location + New Size(disegno.Riquadro.Width \ 2, disegno.Riquadro.Height \ 2)
        Assert.Equal(Color.White.ToArgb(), disegno.Immagine.GetPixel(centro.X, centro.Y).ToArgb())
    End Sub

End Class
