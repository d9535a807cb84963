' Sostituto (stand-in) di GMap.NET, che nessun registro di pacchetti serve qui: il controllo mappa
' con i suoi strati, solo i membri che il progetto chiama. Nessuna tessera di mappa: i server delle
' tessere non si raggiungono, quindi lo sfondo resta in tinta unita.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Namespace GMap.NET.WindowsForms

    ''' <summary>
    ''' Only OnMouseOver exists here, while GMap.NET's MarkerTooltipMode also has Always and Never.
    ''' </summary>
    Public Enum MarkerTooltipMode
        OnMouseOver
    End Enum

    ''' <summary>
    ''' Mappa in proiezione Web Mercator: tessere di 256 pixel, 2^Zoom tessere per lato, Position al
    ''' centro del controllo.
    ''' </summary>
    Public Class GMapControl
        Inherits UserControl

        Private Const ZoomMassimo As Integer = 18
        Private ReadOnly _suggerimento As New ToolTip()
        Private _position As PointLatLng
        Private _zoom As Double

        Public ReadOnly Property Overlays As New ObservableCollection(Of GMapOverlay)
        Public Property HoldInvalidation As Boolean

        Public Sub New()
            DoubleBuffered = True
            AddHandler Overlays.CollectionChanged, AddressOf StratiCambiati
        End Sub

        Public Property Position As PointLatLng
            Get
                Return _position
            End Get
            Set(value As PointLatLng)
                _position = value
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' This stub stores any value as given, even one beyond its limit of 18. GMap.NET's Zoom
        ''' setter keeps the value between MinZoom and MaxZoom.
        ''' </summary>
        Public Property Zoom As Double
            Get
                Return _zoom
            End Get
            Set(value As Double)
                _zoom = value
                Invalidate()
            End Set
        End Property

        Private Sub StratiCambiati(sender As Object, e As NotifyCollectionChangedEventArgs)
            If e.NewItems IsNot Nothing Then
                For Each strato As GMapOverlay In e.NewItems
                    strato.Control = Me
                Next
            End If
            If Not HoldInvalidation Then Invalidate()
        End Sub

        ' Coordinate Mercatore normalizzate: 0..1 da ovest a est e da nord a sud.
        Private Shared Function Mercatore(p As PointLatLng) As (X As Double, Y As Double)
            Dim s As Double = Math.Sin(p.Lat * Math.PI / 180)
            Return ((p.Lng + 180) / 360, 0.5 - Math.Log((1 + s) / (1 - s)) / (4 * Math.PI))
        End Function

        Public Function FromLatLngToLocal(punto As PointLatLng) As GPoint
            Dim lato As Double = 256 * Math.Pow(2, _zoom)
            Dim p = Mercatore(punto)
            Dim c = Mercatore(_position)
            Return New GPoint(CLng((p.X - c.X) * lato + Width / 2), CLng((p.Y - c.Y) * lato + Height / 2))
        End Function

        ''' <summary>
        ''' Centra il riquadro dei punti del percorso al massimo zoom intero in cui entra nel controllo.
        ''' </summary>
        Public Sub ZoomAndCenterRoute(percorso As GMapRoute)
            If percorso.Points.Count = 0 Then Return
            Dim nordOvest = Mercatore(New PointLatLng(percorso.Points.Max(Function(p) p.Lat), percorso.Points.Min(Function(p) p.Lng)))
            Dim sudEst = Mercatore(New PointLatLng(percorso.Points.Min(Function(p) p.Lat), percorso.Points.Max(Function(p) p.Lng)))
            Dim centroY As Double = (nordOvest.Y + sudEst.Y) / 2
            _position = New PointLatLng(Math.Atan(Math.Sinh(Math.PI * (1 - 2 * centroY))) * 180 / Math.PI,
                                        (nordOvest.X + sudEst.X) / 2 * 360 - 180)
            Dim z As Integer = ZoomMassimo
            While z > 0 AndAlso ((sudEst.X - nordOvest.X) * 256 * 2 ^ z > Width OrElse (sudEst.Y - nordOvest.Y) * 256 * 2 ^ z > Height)
                z -= 1
            End While
            Zoom = z
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            For Each strato In Overlays
                strato.OnRender(e.Graphics)
            Next
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim sotto = Overlays.SelectMany(Function(o) o.Markers).LastOrDefault(
                Function(m) m.IsHitTestVisible AndAlso Not String.IsNullOrEmpty(m.ToolTipText) AndAlso
                            New Rectangle(m.LocalPosition + m.Scarto, m.Size).Contains(e.Location))
            Dim testo As String = If(sotto Is Nothing, "", sotto.ToolTipText)
            If _suggerimento.GetToolTip(Me) <> testo Then _suggerimento.SetToolTip(Me, testo)
        End Sub
    End Class

    ''' <summary>
    ''' Strato della mappa: disegna poligoni, poi percorsi, poi marker.
    ''' </summary>
    Public Class GMapOverlay
        Public Property Id As String
        Public Property Control As GMapControl
        Public ReadOnly Property Markers As New ObservableCollection(Of GMapMarker)
        Public ReadOnly Property Routes As New List(Of GMapRoute)
        Public ReadOnly Property Polygons As New List(Of GMapPolygon)

        Public Sub New(id As String)
            Me.Id = id
            AddHandler Markers.CollectionChanged,
                Sub(s, e)
                    If e.NewItems Is Nothing Then Return
                    For Each marker As GMapMarker In e.NewItems
                        marker.Overlay = Me
                    Next
                End Sub
        End Sub

        Public Overridable Sub OnRender(g As Graphics)
            For Each poligono In Polygons
                poligono.LocalPoints.Clear()
                poligono.LocalPoints.AddRange(poligono.Points.Select(AddressOf Control.FromLatLngToLocal))
                poligono.OnRender(g)
            Next
            For Each percorso In Routes
                Dim punti = percorso.Points.Select(AddressOf Control.FromLatLngToLocal).Select(Function(p) New Point(CInt(p.X), CInt(p.Y))).ToArray()
                If percorso.Stroke IsNot Nothing AndAlso punti.Length > 1 Then g.DrawLines(percorso.Stroke, punti)
            Next
            ' Il marker disegna in coordinate del controllo, a partire dalla sua posizione locale.
            For Each marker In Markers
                Dim locale = Control.FromLatLngToLocal(marker.Position)
                marker.LocalPosition = New Point(CInt(locale.X), CInt(locale.Y))
                marker.OnRender(g)
            Next
        End Sub
    End Class

    Public MustInherit Class GMapMarker
        Public Property Position As PointLatLng
        Public Property LocalPosition As Point
        Public Property Size As Size
        Public Property ToolTipText As String
        Public Property ToolTipMode As MarkerTooltipMode
        Public Property IsHitTestVisible As Boolean = True
        Public Property Overlay As GMapOverlay
        ' Spostamento dell'area del marker (Size) rispetto alla sua posizione locale.
        Friend Scarto As Size

        Public Sub New(posizione As PointLatLng)
            Position = posizione
        End Sub

        Public Overridable Sub OnRender(g As Graphics)
        End Sub
    End Class

    Public Class GMapRoute
        Public Property Points As List(Of PointLatLng)
        Public Property Name As String
        Public Property Tag As Object
        Public Property IsHitTestVisible As Boolean
        ''' <summary>
        ''' The stroke starts as Nothing here, so a route is drawn only once a pen is set. In
        ''' GMap.NET a new route gets a default stroke.
        ''' </summary>
        Public Property Stroke As Pen

        Public Sub New(points As IEnumerable(Of PointLatLng), name As String)
            Me.Points = points.ToList()
            Me.Name = name
        End Sub
    End Class

    Public Class GMapPolygon
        Public Property Points As List(Of PointLatLng)
        Public Property Name As String
        Public Property Tag As Object
        Public Property IsHitTestVisible As Boolean
        ''' <summary>
        ''' Fill and Stroke start as Nothing here, so a polygon shows nothing until they are set.
        ''' GMap.NET gives a new polygon a default fill and stroke.
        ''' </summary>
        Public Property Fill As Brush
        Public Property Stroke As Pen
        Public ReadOnly Property LocalPoints As New List(Of GPoint)

        Public Sub New(points As IEnumerable(Of PointLatLng), name As String)
            Me.Points = points.ToList()
            Me.Name = name
        End Sub

        ''' <summary>
        ''' Riempie e contorna il poligono sui suoi punti locali.
        ''' </summary>
        Public Overridable Sub OnRender(g As Graphics)
            If LocalPoints.Count < 3 Then Return
            Dim punti = LocalPoints.Select(Function(p) New Point(CInt(p.X), CInt(p.Y))).ToArray()
            If Fill IsNot Nothing Then g.FillPolygon(Fill, punti)
            If Stroke IsNot Nothing Then g.DrawPolygon(Stroke, punti)
        End Sub
    End Class

End Namespace
