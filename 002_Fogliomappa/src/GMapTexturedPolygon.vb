Imports GMap.NET.WindowsForms
Imports System.Drawing.Drawing2D

''' <summary>
''' Polygon filled with an image stretched to its screen bounding box and clipped to its outline.
''' </summary>
Public Class GMapTexturedPolygon
    Inherits GMapPolygon

    Public Property TextureImage As Image

    Public Sub New(points As List(Of GMap.NET.PointLatLng), name As String, image As Image)
        MyBase.New(points, name)
        Me.TextureImage = image
    End Sub

    Public Overrides Sub OnRender(g As System.Drawing.Graphics)
        ' Assicurati che i punti pre-calcolati su schermo dalla libreria siano validi
        If LocalPoints.Count < 3 OrElse TextureImage Is Nothing Then Exit Sub

        ' Convertiamo le coordinate GPoint in Point interi per il ritaglio grafico
        Dim arrayPunti(LocalPoints.Count - 1) As Point
        For i As Integer = 0 To LocalPoints.Count - 1
            arrayPunti(i) = New Point(CInt(LocalPoints(i).X), CInt(LocalPoints(i).Y))
        Next

        ' Calcoliamo il Bounding Box del poligono sullo schermo (coordinate X e Y minime/massime)
        Dim minX As Integer = arrayPunti.Min(Function(p) p.X)
        Dim minY As Integer = arrayPunti.Min(Function(p) p.Y)
        Dim maxX As Integer = arrayPunti.Max(Function(p) p.X)
        Dim maxY As Integer = arrayPunti.Max(Function(p) p.Y)
        Dim blocLargh As Integer = maxX - minX
        Dim blocAlt As Integer = maxY - minY

        ' Collinear points give a zero-width or zero-height box, which leaves no rectangle to draw
        ' into.
        If blocLargh <= 0 OrElse blocAlt <= 0 Then Exit Sub

        ' Salviamo lo stato del contesto grafico e applichiamo il ritaglio
        Dim stato = g.Save()

        Using pathRitaglio As New GraphicsPath()
            pathRitaglio.AddPolygon(arrayPunti)
            g.SetClip(pathRitaglio)

            ' Disegnamo l'immagine facendola coincidere col rettangolo del poligono.
            ' Grazie al Clip sopra, verrà disegnato esclusivamente dentro il profilo del poligono!
            g.DrawImage(TextureImage, New Rectangle(minX, minY, blocLargh, blocAlt))
        End Using

        ' Ripristiniamo il contesto grafico originale
        g.Restore(stato)

        ' Per dare un bordo pulito al confine del poligono satellitare sovrapposto, rimarchiamo i bordi
        If Stroke IsNot Nothing AndAlso Stroke.Width > 0 Then
            g.DrawPolygon(Stroke, arrayPunti)
        End If
    End Sub
End Class
