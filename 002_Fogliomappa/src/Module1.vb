Module Module1

    ''' <summary>
    ''' Shared selection state for the current municipality: Belfiore code, name, bounding box and
    ''' centre.
    ''' </summary>
    Public belfior As String
    Public nomecap As String
    Public maxlat As Double
    Public minlat As Double
    Public minlng As Double
    Public maxlng As Double
    Public LTCENTRO As Double
    Public LNCENTRO As Double

    ''' <summary>
    ''' Returns True only if a network adapter is up and the ping is answered within 3000 ms. Any
    ''' ping exception counts as offline.
    ''' </summary>
    Public Function VerificaInternetReale() As Boolean
        ' Controlliamo prima se c'è una connessione fisica di rete
        If My.Computer.Network.IsAvailable Then
            Try
                ' Tentativo di Ping verso i server di Google
                Return My.Computer.Network.Ping("8.8.8.8", 3000)
            Catch
                ' Se il ping genera un'eccezione, è offline
                Return False
            End Try
        Else
            ' Se non c'è nemmeno il segnale WiFi o cavo Ethernet
            Return False
        End If
    End Function

End Module
