Imports GMap.NET.WindowsForms

''' <summary>
''' Stretches the bitmap from the marker position to EndPosition, recomputing screen pixels on every
''' render.
''' </summary>
Public Class GMapImageOverlay
    Inherits GMapMarker

    Public Property EndPosition As GMap.NET.PointLatLng
    Public Property OverlayImage As Bitmap

    Private _mapControl As GMap.NET.WindowsForms.GMapControl

    Public Sub New(startPos As GMap.NET.PointLatLng, endPos As GMap.NET.PointLatLng, img As Bitmap, map As GMap.NET.WindowsForms.GMapControl)
        MyBase.New(startPos)
        Me.EndPosition = endPos
        Me.OverlayImage = img
        Me._mapControl = map

        ' Imposto una dimensione di partenza non nulla, così non scompare se la mappa viene scalata subito
        Me.Size = New Size(1, 1)
    End Sub

    Public Overrides Sub OnRender(g As System.Drawing.Graphics)
        If OverlayImage Is Nothing OrElse _mapControl Is Nothing Then Exit Sub

        Dim pEnd As GMap.NET.GPoint = _mapControl.FromLatLngToLocal(EndPosition)
        ' dx and dy are negative when EndPosition lies left of or above the anchor. Size takes
        ' their magnitudes, while DrawImage receives the signed values.
        Dim dx As Integer = CInt(pEnd.X) - LocalPosition.X
        Dim dy As Integer = CInt(pEnd.Y) - LocalPosition.Y

        ' FONDAMENTALE: Dimensiono il marker in modo che copra tutto il rettangolo spaziale!
        Me.Size = New Size(Math.Abs(dx), Math.Abs(dy))
        g.DrawImage(OverlayImage, LocalPosition.X, LocalPosition.Y, dx, dy)
    End Sub
End Class
