Public Class guida_speciale

    Private Sub guida_speciale_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The help file must sit in the program folder. When it is absent, only a message is shown
        ' and the box stays empty.
        Dim filePath = Application.StartupPath() + "\comandi_speciali.rtf"

        ' Questo metodo è il più diretto se conosci già il percorso
        If System.IO.File.Exists(filePath) Then
            RichTextBox1.LoadFile(filePath, RichTextBoxStreamType.RichText)
        Else
            MessageBox.Show("Il file NON esiste.")
        End If
    End Sub


    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

End Class
