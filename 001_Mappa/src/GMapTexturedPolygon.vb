Imports GMap.NET.WindowsForms
Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' Polygon that draws an image instead of a fill brush. The image is stretched over the on-screen
''' bounding box and clipped to the outline.
''' </summary>
Public Class GMapTexturedPolygon
    Inherits GMapPolygon

    Public Property TextureImage As Image

    Public Sub New(points As List(Of GMap.NET.PointLatLng), name As String, image As Image)
        MyBase.New(points, name)
        Me.TextureImage = image
    End Sub

    ''' <summary>
    ''' With fewer than three points or no image nothing is drawn, not even the border.
    ''' </summary>
    Public Overrides Sub OnRender(g As Graphics)
        ' Controlla se il poligono e l'immagine sono validi
        If LocalPoints.Count < 3 OrElse TextureImage Is Nothing Then Return

        ' Converte i punti locali in un array di Point per disegnare il clipping path
        Dim pts(LocalPoints.Count - 1) As Point
        For i As Integer = 0 To LocalPoints.Count - 1
            ' Screen coordinates are truncated to whole pixels.
            pts(i) = New Point(CInt(LocalPoints(i).X), CInt(LocalPoints(i).Y))
        Next

        ' Calcola il bounding box del poligono
        Dim minX As Integer = pts.Min(Function(p) p.X)
        Dim minY As Integer = pts.Min(Function(p) p.Y)
        Dim maxX As Integer = pts.Max(Function(p) p.X)
        Dim maxY As Integer = pts.Max(Function(p) p.Y)

        Dim areaWidth As Integer = maxX - minX
        Dim areaHeight As Integer = maxY - minY

        ' Verifica che l'area del poligono abbia dimensioni > 0
        If areaWidth <= 0 OrElse areaHeight <= 0 Then Return

        ' Salva lo stato della grafica prima di disegnare
        Dim state As GraphicsState = g.Save()

        ' Usa un GraphicsPath per delimitare l'area di disegno
        Using path As New GraphicsPath()
            ' The clip is set after Save so that Restore removes it.
            path.AddPolygon(pts)
            ' Imposta la regione di clipping associata al cammino
            g.SetClip(path)
            ' Disegna l'immagine all'interno della regione definita dal path
            g.DrawImage(TextureImage, New Rectangle(minX, minY, areaWidth, areaHeight))
        End Using

        ' Ripristina lo stato della grafica rimuovendo il clipping
        g.Restore(state)

        ' Disegna il bordo (Stroke) se specificato
        If Stroke IsNot Nothing AndAlso Stroke.Width > 0 Then
            ' The border is drawn after Restore, so the clip no longer cuts off the outer half of
            ' the pen width.
            g.DrawPolygon(Stroke, pts)
        End If
    End Sub
End Class
