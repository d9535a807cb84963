Imports System.IO

Public Class GeodatabaseManager

    ''' <summary>
    ''' Legge il file comuni_italia_principali.csv
    ''' e restituisce sia il nome ufficiale del comune che le sue precise vaste coordinate geografiche (bounding box)
    ''' direttamente integrate sul file CSV senza la necessità di connessione web o di SDF a tappa esterni.
    ''' </summary>
    Public Async Function GetComuniItalianiAsync() As Task(Of List(Of ComuneData))
        ' The CSV must sit beside the executable. If it is missing, StreamReader throws and the
        ' exception reaches the awaiting caller.
        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim percorsoCSV As String = Path.Combine(baseDir, "comuni_italia_principali.csv")

        Dim tempList As New List(Of ComuneData)

        ' Usiamo un breve ritardo per dare respiro al thread della UI in Windows Forms
        Await Task.Delay(100)

        Using sr As New IO.StreamReader(percorsoCSV)
            Dim firstLine As Boolean = True
            Dim currentLine As String = sr.ReadLine()

            While currentLine IsNot Nothing
                ' The first line is treated as a header and is always skipped, even if it holds
                ' data.
                If firstLine Then
                    firstLine = False
                    currentLine = sr.ReadLine()
                    Continue While
                End If

                If Not String.IsNullOrWhiteSpace(currentLine) Then
                    ' Fields are split on semicolons with no quote handling. Column order is name,
                    ' Belfiore, min lat, max lat, min lon, max lon. Rows under six fields are
                    ' dropped silently. Coordinates take a point decimal whatever the culture, and
                    ' one unparsable coordinate aborts the whole load.
                    Dim campi As String() = currentLine.Split(";"c)
                    ' Verifichiamo di avere almeno le 6 colonne (Nome, Belfiore, latmin, latmax, lonmin, lonmax)
                    If campi.Length >= 6 Then
                        ' Ipotizzando un formato standard per latitudini e longitudini (punto decimale negli oggetti con . )
                        tempList.Add(New ComuneData With {
                        .Nome = campi(0).Trim(),
                        .CodiceBelfiore = campi(1).Trim(),
                        .LatMin = Double.Parse(campi(2).Trim(), Globalization.CultureInfo.InvariantCulture),
                        .LngMin = Double.Parse(campi(4).Trim(), Globalization.CultureInfo.InvariantCulture),
                        .LatMax = Double.Parse(campi(3).Trim(), Globalization.CultureInfo.InvariantCulture),
                        .LngMax = Double.Parse(campi(5).Trim(), Globalization.CultureInfo.InvariantCulture)
                    })
                    End If
                End If
                currentLine = sr.ReadLine()
            End While
        End Using

        ' Torniamo la lista completa ordinata per nome come snapshot atomico sicuro
        Return tempList.OrderBy(Function(c) c.Nome).ToList()
    End Function

End Class

''' <summary>
''' Un comune con il suo codice Belfiore e il riquadro geografico in gradi.
''' </summary>
Public Class ComuneData
    Public Property Nome As String
    Public Property CodiceBelfiore As String
    Public Property LatMin As Double
    Public Property LngMin As Double
    Public Property LatMax As Double
    Public Property LngMax As Double
End Class
