' Sostituto (stand-in) di GMap.NET, che nessun registro di pacchetti serve qui: il segnaposto a
' spillo, solo i membri e i tipi che il progetto chiama.
Imports System.Drawing

Namespace GMap.NET.WindowsForms.Markers

    ''' <summary>
    ''' Il nome dà il colore dello spillo: la parte prima di "_".
    ''' </summary>
    Public Enum GMarkerGoogleType
        red
        red_pushpin
    End Enum

    ''' <summary>
    ''' Spillo con la punta sulla sua posizione.
    ''' </summary>
    Public Class GMarkerGoogle
        Inherits GMapMarker

        Public ReadOnly Property Type As GMarkerGoogleType

        Public Sub New(p As PointLatLng, tipo As GMarkerGoogleType)
            MyBase.New(p)
            Type = tipo
            Size = New Size(20, 32)
            Scarto = New Size(-10, -32)
        End Sub

        Public Overrides Sub OnRender(g As Graphics)
            Dim x = LocalPosition.X, y = LocalPosition.Y
            Using pennello As New SolidBrush(Color.FromName(Type.ToString().Split("_"c)(0)))
                g.FillPolygon(pennello, {New Point(x - 7, y - 18), New Point(x + 7, y - 18), LocalPosition})
                g.FillEllipse(pennello, x - 10, y - 32, 20, 20)
            End Using
            g.FillEllipse(Brushes.White, x - 4, y - 26, 8, 8)
        End Sub
    End Class

End Namespace
