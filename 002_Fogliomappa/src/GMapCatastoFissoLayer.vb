Imports System.IO
Imports GMap.NET.WindowsForms

''' <summary>
''' Overlay that draws a georeferenced image over its lat/lon box, after the base rendering so the
''' image lies on top.
''' </summary>
Public Class GMapCatastoFissoLayer
    Inherits GMapOverlay

    Private m_PercorsoFile As String
    Private m_LatMin As Double
    Private m_LonMin As Double
    Private m_LatMax As Double
    Private m_LonMax As Double

    ''' <summary>
    ''' Costruttore del Layer Catasto Fisso georeferenziato.
    ''' </summary>
    Public Sub New(idLayer As String, percorsoFile As String, latMin As Double, lonMin As Double, latMax As Double, lonMax As Double)
        MyBase.New(idLayer)
        Me.m_PercorsoFile = percorsoFile
        Me.m_LatMin = latMin
        Me.m_LonMin = lonMin
        Me.m_LatMax = latMax
        Me.m_LonMax = lonMax
    End Sub

    ''' <summary>
    ''' Disegno tramite il motore di rendering della mappa, proiettando i Bounding Box GPS.
    ''' </summary>
    Public Overrides Sub OnRender(g As System.Drawing.Graphics)
        MyBase.OnRender(g)

        ' Without a control there is no projection, so nothing is drawn.
        If File.Exists(m_PercorsoFile) AndAlso Me.Control IsNot Nothing Then
            ' Load or draw errors are swallowed, and the map simply shows no image.
            Try
                ' Image.FromFile holds a lock on the file until disposal. Opening and disposing it
                ' per render keeps the file unlocked between frames.
                Using img As System.Drawing.Image = System.Drawing.Image.FromFile(m_PercorsoFile)
                    ' Trasposizione dai coordinate Lat/Lon reali (basato sul formato salvato) in punti interfaccia (px)
                    Dim puntoSxAlto As GMap.NET.PointLatLng = New GMap.NET.PointLatLng(m_LatMax, m_LonMin) ' in GMap.NET alto-sinistra corrisponde a Lat alta e Lon bassa 
                    Dim puntoDxBasso As GMap.NET.PointLatLng = New GMap.NET.PointLatLng(m_LatMin, m_LonMax) ' basso-destra corrisponde a Lat bassa e Lon alta

                    Dim pSX As GMap.NET.GPoint = Me.Control.FromLatLngToLocal(puntoSxAlto)
                    Dim pDX As GMap.NET.GPoint = Me.Control.FromLatLngToLocal(puntoDxBasso)

                    ' Width and height span the NW to SE corners. For example, y 80 and y 260 give
                    ' a height of 180. Swapped bounds make them negative.
                    Dim larghezzaPx As Integer = CInt(pDX.X - pSX.X)
                    Dim altezzaPx As Integer = CInt(pDX.Y - pSX.Y)

                    g.DrawImage(img, CInt(pSX.X), CInt(pSX.Y), larghezzaPx, altezzaPx)
                End Using
            Catch ex As Exception
            End Try
        End If
    End Sub
End Class
