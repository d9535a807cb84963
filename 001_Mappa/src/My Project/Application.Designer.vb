Namespace My

    ''' <summary>
    ''' Avvio del programma: la finestra principale è l'istanza predefinita di Form1.
    ''' </summary>
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThrough()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Mappa.Form1
        End Sub
    End Class

End Namespace
