' Runs a map window built on a GMap.NET control, with a File / Modifica / Info menu and a bottom
' panel of three coordinate text boxes. Menu handlers pick files through ScegliFile, which reuses
' the form's two shared dialogs. Conversions go through Converti, which chains an open dialog, a
' save dialog and a conversion delegate, so cancelling either dialog skips the conversion. Imports
' draw onto GMapControl1 through ImportaDaGeoJSON and ImportaEDisegnaDatiMappa, exchanging state
' with them through the shared names qpath, posx, sifatto and margine. Each edit of TextBox6 is
' passed straight to ConvertiEStampa.
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET.WindowsForms.ToolTips

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Const EM_SETCUEBANNER As Integer = &H1501
    ''' <summary>
    ''' Declared Auto, so the String lParam is marshalled with the platform's character set, which
    ''' is Unicode on Windows NT; EM_SETCUEBANNER only accepts a wide string for its cue text.
    ''' </summary>
    Private Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
    Dim chico, primo, poly As Boolean
    Dim DTOTAL, lt_primo, ln_primo As Double
    Dim ntipo As Integer
    Dim ces, cno As Double
    Dim latu, lngu As Double
    ''' <summary>
    ''' Declared without bounds, so both arrays are Nothing until an array is assigned or they are
    ''' sized with ReDim.
    ''' </summary>
    Dim ulat(), ulgn() As Double
    Dim np As Integer

    Dim lt, ln As Double
    Dim t, t1, t2, t3, tn, oo, oo1, triga As String

    Dim point_type As GMarkerGoogleType

    Private overlayMarker As GMapOverlay ' creazione del layer per l'overlayMarker
    Private overlayRotte As GMapOverlay
    'VARIABILI PER DARE STYLE AL POLIGONO
    Private puntoCli As PointLatLng
    Private puntiPoligono As List(Of PointLatLng)
    Private overlayPoligonos As GMapOverlay
    Private overlayPoligono As GMapOverlay
    Private Overlaymappa As GMapOverlay ' creazione del layer per il cavo fibra ottica
    Private puntiTemporanei As List(Of PointLatLng) ' Per salvare temporaneamente i punti del poligono
    Private ultimoPoligonoMemorizzato As List(Of PointLatLng) ' Per memorizzare l'ultimo poligono misurato

    Dim LineeSelezionate As List(Of GMapRoute)    ' Lista delle rotte selezionate
    Private poligonoSelezionato As GMapPolygon

    Private ReadOnly routesOverlay As Object
    Private Const TOLLERANZA_METRI As Double = 100.0

    Dim f5 As Form5
    Dim f2 As Form2

    ' Dichiarazioni globali
    Private ultimaPosizioneMouse As System.Drawing.Point
    Private isMouseOverMarker As Boolean

    Private toolTipMappa As ToolTip
    Private markerCorrente As GMapMarker

    'Requito dal Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents is what lets the Handles clauses below attach to these controls; assigning
    ''' another instance to one of these fields moves its handlers to the new object.
    ''' </summary>
    Friend WithEvents GMapControl1 As GMap.NET.WindowsForms.GMapControl
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton3 As System.Windows.Forms.RadioButton
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents Label1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TextBoxLng As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxLat As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents EsciToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox5 As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents ModificaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Distanza As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InfoToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InformazioniToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem4 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem6 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EsportaKMLGoogleMyMapsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ImmagineDisplayJPGToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SelezioneImmaginePNGToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem5 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem7 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileCSVToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem8 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileKMLToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents combo_colore As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents InfoComuneInseritoDallaListaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents FileJSON As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem9 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem11 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EliminaPoligoniToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LabelZoom1 As System.Windows.Forms.Label
    Friend WithEvents ToolStripMenuItem10 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem12 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem13 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpzioniZoomToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BloccaZoomVariabileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ZoomVariabileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem14 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ToolStripMenuItem15 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents Text_centro As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents testo_localita As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents cercalocalita As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Licenza_pro As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ApriGuidaCmd As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TextBox6 As System.Windows.Forms.TextBox
    Friend WithEvents ImportaFileGPXKMLToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ImportaFileGPXJSONToolStripMenuItem As ToolStripMenuItem

    Friend WithEvents ToolStripMenuItem16 As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem17 As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As ToolStripSeparator
    Friend WithEvents ToolStripMenuItem18 As ToolStripMenuItem
    Friend WithEvents BloccoPoligoniMappaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AttivaSpostaSottoPoligonoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AttivaMarginiPoligoniToolStripMenuItem As ToolStripMenuItem

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.GMapControl1 = New GMap.NET.WindowsForms.GMapControl()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FileJSON = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem16 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportaFileGPXKMLToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportaFileGPXJSONToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EsportaKMLGoogleMyMapsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem17 = New System.Windows.Forms.ToolStripMenuItem()
        Me.EsciToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ModificaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AttivaMarginiPoligoniToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InfoToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.Licenza_pro = New System.Windows.Forms.ToolStripMenuItem()
        Me.ApriGuidaCmd = New System.Windows.Forms.ToolStripMenuItem()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TextBox6 = New System.Windows.Forms.TextBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.MenuStrip1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GMapControl1: Roma al centro, con l'Italia intera in vista
        '
        Me.GMapControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GMapControl1.Name = "GMapControl1"
        Me.GMapControl1.Position = New GMap.NET.PointLatLng(41.9028, 12.4964)
        Me.GMapControl1.Zoom = 5
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ModificaToolStripMenuItem, Me.InfoToolStripMenuItem1})
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileJSON, Me.ToolStripMenuItem16, Me.ImportaFileGPXKMLToolStripMenuItem, Me.ImportaFileGPXJSONToolStripMenuItem, Me.EsportaKMLGoogleMyMapsToolStripMenuItem, Me.ToolStripMenuItem17, Me.EsciToolStripMenuItem})
        Me.FileToolStripMenuItem.Text = "File"
        Me.FileJSON.Text = "Apri dati mappa (JSON)..."
        Me.ToolStripMenuItem16.Text = "Importa GeoJSON..."
        Me.ImportaFileGPXKMLToolStripMenuItem.Text = "Converti file GPX in KML..."
        Me.ImportaFileGPXJSONToolStripMenuItem.Text = "Importa file GPX (GeoJSON)..."
        Me.EsportaKMLGoogleMyMapsToolStripMenuItem.Text = "Esporta KML per Google My Maps..."
        Me.ToolStripMenuItem17.Text = "Esporta DXF..."
        Me.EsciToolStripMenuItem.Text = "Esci"
        Me.ModificaToolStripMenuItem.DropDownItems.Add(Me.AttivaMarginiPoligoniToolStripMenuItem)
        Me.ModificaToolStripMenuItem.Text = "Modifica"
        Me.AttivaMarginiPoligoniToolStripMenuItem.CheckOnClick = True
        Me.AttivaMarginiPoligoniToolStripMenuItem.Text = "Attiva margini poligoni"
        Me.InfoToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Licenza_pro, Me.ApriGuidaCmd})
        Me.InfoToolStripMenuItem1.Text = "Info"
        Me.Licenza_pro.Text = "Licenza"
        Me.ApriGuidaCmd.Text = "Guida ai comandi"
        '
        'Panel1: coppia "lat,lon" in TextBox6, Gauss-Boaga in TextBox2 e TextBox3
        '
        Me.Panel1.Controls.AddRange(New System.Windows.Forms.Control() {Me.TextBox6, Me.TextBox2, Me.TextBox3})
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1000, 32)
        Me.TextBox6.Location = New System.Drawing.Point(8, 6)
        Me.TextBox6.Name = "TextBox6"
        Me.TextBox6.Size = New System.Drawing.Size(220, 20)
        Me.TextBox2.Location = New System.Drawing.Point(240, 6)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.ReadOnly = True
        Me.TextBox2.Size = New System.Drawing.Size(220, 20)
        Me.TextBox3.Location = New System.Drawing.Point(470, 6)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.ReadOnly = True
        Me.TextBox3.Size = New System.Drawing.Size(220, 20)
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1000, 700)
        Me.Controls.Add(Me.GMapControl1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "Form1"
        Me.Text = "Mappa"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    ''' <summary>
    ''' Each filter is a "description|pattern" pair for FileDialog.Filter.
    ''' </summary>
    Private Const FiltroDatiJson As String = "File JSON (*.json)|*.json"
    ''' <summary>
    ''' Semicolons join two patterns under one description, so both .geojson and .json files are
    ''' listed together.
    ''' </summary>
    Private Const FiltroGeoJson As String = "File GeoJSON (*.geojson;*.json)|*.geojson;*.json"
    Private Const FiltroGpx As String = "File GPX (*.gpx)|*.gpx"
    Private Const FiltroKml As String = "File KML (*.kml)|*.kml"

    ''' <summary>
    ''' Chiede un file con la finestra data: Nothing se l'utente annulla.
    ''' </summary>
    Private Function ScegliFile(finestra As FileDialog, filtro As String) As String
        ' The filter is set on every call because the same two dialog instances serve every menu
        ' entry, each with its own file type.
        finestra.Filter = filtro
        ' Clears the previous choice, so a name picked for one operation is not offered again for
        ' another.
        finestra.FileName = ""
        ' Passing Me makes the form the dialog's owner, so the dialog stays modal over the map.
        ' Any result other than OK, including closing the window, returns Nothing, and callers
        ' test for that to stop.
        Return If(finestra.ShowDialog(Me) = DialogResult.OK, finestra.FileName, Nothing)
    End Function

    ' Porta il GeoJSON sulla mappa e la centra sull'ultima coordinata letta.
    Private Sub MostraGeoJSON(fileJson As String)
        ' No Try here, so an exception from the import reaches the caller before the map is moved.
        ImportaDaGeoJSON(fileJson, GMapControl1)
        ' Reads posx only after the import has returned.
        GMapControl1.Position = posx
    End Sub

    Private Sub FileJSON_Click(sender As Object, e As EventArgs) Handles FileJSON.Click
        Dim fileJson = ScegliFile(OpenFileDialog1, FiltroDatiJson)
        ' Nothing means the user cancelled the dialog, so nothing is loaded and qpath keeps its
        ' old value.
        If fileJson Is Nothing Then Return
        ' Le immagini dei poligoni con texture si cercano nella cartella del file.
        qpath = IO.Path.GetDirectoryName(fileJson)
        ' A load error is shown as a message box and the handler returns normally, so the form
        ' stays open.
        Try
            ImportaEDisegnaDatiMappa(fileJson, GMapControl1)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Errore", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ToolStripMenuItem16_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem16.Click
        Dim fileJson = ScegliFile(OpenFileDialog1, FiltroGeoJson)
        ' Unlike the JSON entry, this path has no Try and leaves qpath unchanged.
        If fileJson IsNot Nothing Then MostraGeoJSON(fileJson)
    End Sub

    ''' <summary>
    ''' Chiede il file da leggere e quello da scrivere, poi converte. Restituisce il file scritto, o
    ''' Nothing se l'utente annulla.
    ''' </summary>
    Private Function Converti(filtroDa As String, filtroA As String, conversione As Action(Of String, String)) As String
        ' If the open dialog is cancelled, fileDa is Nothing, and the If below skips the save
        ' dialog entirely.
        Dim fileDa = ScegliFile(OpenFileDialog1, filtroDa)
        Dim fileA = If(fileDa Is Nothing, Nothing, ScegliFile(SaveFileDialog1, filtroA))
        ' The delegate runs only when both dialogs returned a file. For example, picking a.gpx and
        ' then cancelling the save dialog gives fileA Nothing, so no conversion is done.
        If fileA IsNot Nothing Then conversione(fileDa, fileA)
        ' Returns the chosen output path even if the conversion failed. Callers that need to know
        ' about success must check a separate flag, as the GeoJSON import does with sifatto.
        Return fileA
    End Function

    Private Sub ImportaFileGPXKMLToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportaFileGPXKMLToolStripMenuItem.Click
        ' The returned path is discarded, and any exception from convertgps propagates out of this
        ' handler.
        Converti(FiltroGpx, FiltroKml, AddressOf convertgps)
    End Sub

    Private Sub ImportaFileGPXJSONToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportaFileGPXJSONToolStripMenuItem.Click
        ' The lambda's two parameters receive fileDa and fileA from Converti, in that order.
        Dim fileJson = Converti(FiltroGpx, FiltroGeoJson,
                                Sub(fileGpx, fileScritto)
                                    Try
                                        ' Any exception is swallowed here, so Converti still
                                        ' returns the output path afterwards.
                                        GpxConverter.ConvertGpxToJsonWithMarkers(fileGpx, fileScritto)
                                    Catch
                                        ' Il convertitore ha già mostrato l'errore e lasciato sifatto a False.
                                    End Try
                                End Sub)
        ' AndAlso checks cancellation first. The file is drawn only when a path was chosen and
        ' sifatto reports success, so a failed conversion shows nothing on the map.
        If fileJson IsNot Nothing AndAlso sifatto Then MostraGeoJSON(fileJson)
    End Sub

    Private Sub EsportaKMLGoogleMyMapsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EsportaKMLGoogleMyMapsToolStripMenuItem.Click
        ' Same open-then-save pattern, reading a map-data JSON and writing KML; the result is not
        ' loaded onto the map.
        Converti(FiltroDatiJson, FiltroKml, AddressOf ConvertJsonToKml)
    End Sub

    Private Sub ToolStripMenuItem17_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem17.Click
        ' Inline DXF filter, because this is the only entry that uses it; output is written but
        ' not displayed.
        Converti(FiltroGeoJson, "File DXF (*.dxf)|*.dxf", AddressOf dxf_converti)
    End Sub

    Private Sub EsciToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EsciToolStripMenuItem.Click
        ' Close raises the form's closing events, which can still cancel the close.
        Me.Close()
    End Sub

    Private Sub AttivaMarginiPoligoniToolStripMenuItem_CheckedChanged(sender As Object, e As EventArgs) Handles AttivaMarginiPoligoniToolStripMenuItem.CheckedChanged
        ' With CheckOnClick set, each click flips Checked and raises this event, so margine always
        ' mirrors the menu tick. It would also update if Checked were set from code.
        margine = AttivaMarginiPoligoniToolStripMenuItem.Checked
    End Sub

    Private Sub Licenza_pro_Click(sender As Object, e As EventArgs) Handles Licenza_pro.Click
        lice.Show()
    End Sub

    Private Sub ApriGuidaCmd_Click(sender As Object, e As EventArgs) Handles ApriGuidaCmd.Click
        guida_speciale.Show()
    End Sub

    Private Sub TextBox6_TextChanged(sender As Object, e As EventArgs) Handles TextBox6.TextChanged
        ' Fires on every keystroke, so ConvertiEStampa also receives incomplete text, such as
        ' "41." while a pair is still being typed.
        ConvertiEStampa(TextBox6.Text)
    End Sub

End Class
