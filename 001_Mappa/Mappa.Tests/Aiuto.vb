<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Aiuto

    ''' <summary>
    ''' Esegue l'azione chiudendo ogni finestra aperta, come i messaggi con cui finiscono i convertitori.
    ''' </summary>
    Sub SenzaMessaggi(azione As Action)
        ' A Windows Forms timer ticks only while this thread pumps messages, so the closing runs
        ' inside any modal loop that azione opens, and Using stops the timer when azione returns
        ' or throws.
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       ' ToList takes a snapshot, since closing a form changes
                                       ' OpenForms during the loop.
                                       For Each finestra In Application.OpenForms.Cast(Of Form).ToList()
                                           finestra.Close()
                                       Next
                                   End Sub
            timer.Start()
            azione()
        End Using
    End Sub

    Function FileTemporaneo(estensione As String, Optional testo As String = Nothing) As String
        Dim percorso = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & estensione)
        ' With no text no file is created, so output paths start out absent.
        If testo IsNot Nothing Then File.WriteAllText(percorso, testo)
        Return percorso
    End Function

End Module
