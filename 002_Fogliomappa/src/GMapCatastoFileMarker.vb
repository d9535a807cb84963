Imports System.IO
Imports GMap.NET.WindowsForms

''' <summary>
''' Marker that draws an image file over a lat/lon box, at the box's projected corners.
''' </summary>
Public Class GMapCatastoFileMarker
    Inherits GMapMarker

    Private m_PercorsoFile As String
    Private m_LatMin As Double
    Private m_LonMin As Double
    Private m_LatMax As Double
    Private m_LonMax As Double

    ''' <summary>
    ''' Costruttore del GMapCatastoFileMarker utilizzando coordinate geografiche e referenze nativo-pixel libreria.
    ''' </summary>
    Public Sub New(pernoCentro As GMap.NET.PointLatLng, percorsoFile As String, latMin As Double, lonMin As Double, latMax As Double, lonMax As Double)
        MyBase.New(pernoCentro)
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
        ' Nothing is drawn if the file is missing or the marker is not attached to an overlay with
        ' a control.
        If File.Exists(m_PercorsoFile) AndAlso Overlay IsNot Nothing AndAlso Overlay.Control IsNot Nothing Then
            ' Any load or draw error is swallowed, leaving the area blank.
            Try
                Using img As System.Drawing.Image = System.Drawing.Image.FromFile(m_PercorsoFile)
                    ' Trasposizione degli argomenti geodetici specifici dell'immagine nel sistema corrente della mappa in pixel
                    Dim pointNord_Ovest As GMap.NET.PointLatLng = New GMap.NET.PointLatLng(m_LatMax, m_LonMin)
                    Dim pointSud_Est As GMap.NET.PointLatLng = New GMap.NET.PointLatLng(m_LatMin, m_LonMax)

                    Dim psPixOrigine As GMap.NET.GPoint = Me.Overlay.Control.FromLatLngToLocal(pointNord_Ovest)
                    Dim psPixSudEst As GMap.NET.GPoint = Me.Overlay.Control.FromLatLngToLocal(pointSud_Est)

                    ' The pixel spans between the corners. For example, x 200 and x 520 give a
                    ' width of 320.
                    Dim larghezzaPx As Integer = CInt(psPixSudEst.X - psPixOrigine.X)
                    Dim altezzaPx As Integer = CInt(psPixSudEst.Y - psPixOrigine.Y)

                    ' La grafica è in coordinate del controllo: l'immagine parte dall'angolo nord-ovest proiettato.
                    g.DrawImage(img, CInt(psPixOrigine.X), CInt(psPixOrigine.Y), larghezzaPx, altezzaPx)
                End Using
            Catch e As Exception

            End Try
        End If
    End Sub
End Class
