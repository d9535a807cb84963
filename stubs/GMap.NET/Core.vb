' Sostituto (stand-in) di GMap.NET, che nessun registro di pacchetti serve qui: solo i tipi di base
' che il progetto chiama, scritti a partire dai suoi usi.
Namespace GMap.NET

    ''' <summary>
    ''' Punto geografico in gradi WGS84.
    ''' </summary>
    Public Structure PointLatLng
        Public Property Lat As Double
        Public Property Lng As Double

        Public Sub New(lat As Double, lng As Double)
            Me.Lat = lat
            Me.Lng = lng
        End Sub
    End Structure

    ''' <summary>
    ''' Punto in pixel sul controllo.
    ''' </summary>
    Public Structure GPoint
        Public Property X As Long
        Public Property Y As Long

        Public Sub New(x As Long, y As Long)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

End Namespace
