Imports System.IO
Imports GMap.NET.WindowsForms

''' <summary>
''' Draws an image file stretched over a lat/lon box. Placement uses the projected corners directly,
''' not the anchor position.
''' </summary>
Public Class GMapCatastoFileOverlay
    Inherits GMapMarker

    Private m_PercorsoFile As String
    Private m_LatMin As Double
    Private m_LonMin As Double
    Private m_LatMax As Double
    Private m_LonMax As Double

    ''' <summary>
    ''' Costruttore 
    ''' </summary>
    Public Sub New(puntoAncoraggio As GMap.NET.PointLatLng, percorsoFile As String, latMin As Double, lonMin As Double, latMax As Double, lonMax As Double)
        ' Usiamo il punto di origine del Bounding Box come Punto Ancoraggio.
        MyBase.New(puntoAncoraggio)
        Me.m_PercorsoFile = percorsoFile
        Me.m_LatMin = latMin
        Me.m_LonMin = lonMin
        Me.m_LatMax = latMax
        Me.m_LonMax = lonMax
    End Sub

    ''' <summary>
    ''' In questo metodo usiamo proprio l'API FromLatLngToLocal per tradurre i vertici geografici reali in coordinate su schermo.
    ''' </summary>
    Public Overrides Sub OnRender(g As System.Drawing.Graphics)
        ' A missing file or an overlay without a control draws nothing. The file is reopened on
        ' every render.
        If File.Exists(m_PercorsoFile) AndAlso Overlay IsNot Nothing AndAlso Overlay.Control IsNot Nothing Then
            ' Any error while loading or drawing is swallowed, which leaves the area blank.
            Try
                Using img As System.Drawing.Image = System.Drawing.Image.FromFile(m_PercorsoFile)
                    ' Proiettiamo gli angoli geografici della mappa in pixel locali
                    Dim puntoSxAlto As GMap.NET.PointLatLng = New GMap.NET.PointLatLng(m_LatMax, m_LonMin)
                    Dim puntoDxBasso As GMap.NET.PointLatLng = New GMap.NET.PointLatLng(m_LatMin, m_LonMax)

                    Dim pSX As GMap.NET.GPoint = Overlay.Control.FromLatLngToLocal(puntoSxAlto)
                    Dim pDX As GMap.NET.GPoint = Overlay.Control.FromLatLngToLocal(puntoDxBasso)

                    ' Misure reali dello spessore dell'immagine sul monitor
                    Dim larghezzaPx As Integer = CInt(pDX.X - pSX.X)
                    Dim altezzaPx As Integer = CInt(pDX.Y - pSX.Y)

                    g.DrawImage(img, CInt(pSX.X), CInt(pSX.Y), larghezzaPx, altezzaPx)
                End Using
            Catch ex As Exception
            End Try
        End If
    End Sub
End Class
