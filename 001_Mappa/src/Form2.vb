''' <summary>
''' Finestra secondaria di Form1, ancora senza contenuto.
''' </summary>
Public Class Form2
    Inherits System.Windows.Forms.Form
End Class
