''' <summary>
''' Loads licenza.rtf from the application startup folder into RichTextBox1 as rich text when the
''' form loads.
''' </summary>
Public Class lice
    Private Sub lice_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        carica_doc()
    End Sub

    Private Sub carica_doc()
        Dim file0 = Application.StartupPath()
        Dim file_rtf = file0 + "\licenza.rtf"
        RichTextBox1.LoadFile(file_rtf, RichTextBoxStreamType.RichText)
    End Sub

End Class
