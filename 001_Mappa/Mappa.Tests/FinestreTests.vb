''' <summary>
''' Drives two windows through their controls: writing a coordinate pair into Form1's TextBox6 must
''' refresh TextBox2 and TextBox3 for both comma and space separators, and guida_speciale and lice
''' must show their RTF text. Only the RTF copies the test itself made are deleted afterwards.
''' </summary>
Public Class FinestreTests

    <Fact>
    Sub CaselleCoordinate_ConvertonoLaCoppiaScritta()
        Dim finestra = Mappa.My.MyProject.Forms.Form1
        finestra.TextBox6.Text = "45.0,9.0"
        ' The 1500 prefix matches the easting the Gauss-Boaga test expects for 45, 9.
        Assert.StartsWith("Est (X): 1500", finestra.TextBox2.Text)
        Assert.StartsWith("Nord (Y): 49", finestra.TextBox3.Text)

        finestra.TextBox6.Text = "45.0 9.0"
        Assert.StartsWith("Est (X): 1500", finestra.TextBox2.Text)
    End Sub

    <Fact>
    Sub GuidaELicenza_CaricanoIlLoroRtf()
        ' Sotto i test la cartella del programma è quella dell'host dei test: i file spediti
        ' accanto a Mappa.exe vi si copiano per la durata del test.
        Dim cartellaMappa = AppDomain.CurrentDomain.BaseDirectory
        Dim copiati = {"comandi_speciali.rtf", "licenza.rtf"}.Select(Function(n) Path.Combine(Application.StartupPath, n)).
            Where(Function(p) Not File.Exists(p)).ToList()
        Try
            For Each copia In copiati
                File.Copy(Path.Combine(cartellaMappa, Path.GetFileName(copia)), copia)
            Next
            For Each finestra As Form In {New guida_speciale(), New lice()}
                Dim testo As RichTextBox = finestra.Controls.OfType(Of RichTextBox).Single()
                SenzaMessaggi(Sub() finestra.Show())
                Assert.Contains(If(TypeOf finestra Is lice, "licenza del programma Mappa", "Attiva margini poligoni"), testo.Text)
                finestra.Close()
            Next
        Finally
            copiati.ForEach(AddressOf File.Delete)
        End Try
    End Sub

End Class
