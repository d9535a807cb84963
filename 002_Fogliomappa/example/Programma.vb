Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports Foglio_mappa

''' <summary>
''' Esempio: mostra un'immagine sul riquadro di un comune con ciascuno dei cinque strati di
''' Foglio_mappa, ognuno su una delle cinque fasce del riquadro, da ovest a est.
''' Uso: Esempio.exe "Nome comune" immagine.png
''' </summary>
Module Programma

    <STAThread>
    Function Main(argomenti As String()) As Integer
        ' The exit codes are 2 for wrong usage, 1 for a town not in the list, and 0 once the
        ' window is closed.
        If argomenti.Length < 2 Then
            Console.WriteLine("Uso: Esempio <comune> <immagine>")
            Return 2
        End If
        ' .Result blocks until the list is loaded. The first name that matches ignoring case is
        ' taken.
        Dim comune = New GeodatabaseManager().GetComuniItalianiAsync().Result.
            FirstOrDefault(Function(c) String.Equals(c.Nome, argomenti(0), StringComparison.OrdinalIgnoreCase))
        If comune Is Nothing Then
            Console.WriteLine("Comune non trovato nell'elenco: " & argomenti(0))
            Return 1
        End If

        Dim percorso = IO.Path.GetFullPath(argomenti(1))
        Dim nord = comune.LatMax, sud = comune.LatMin
        ' Gives the west edge of strip 0 to 5, where ovest(5) equals LngMax. For example, with
        ' LngMin 12.234 and LngMax 12.856 each strip is 0.1244 wide and ovest(1) is 12.3584.
        Dim ovest = Function(fascia As Integer) comune.LngMin + (comune.LngMax - comune.LngMin) * fascia / 5
        Dim mappa As New GMapControl With {.Dock = DockStyle.Fill}
        Dim marker As New GMapOverlay("marker")
        ' The Using keeps the bitmap alive until Application.Run returns, because the last two
        ' layers draw from it for as long as the window is open.
        Using immagine As New Bitmap(percorso)
            mappa.Overlays.Add(New GMapCatastoFissoLayer("fisso", percorso, sud, ovest(0), nord, ovest(1)))
            marker.Markers.Add(New GMapCatastoFileOverlay(New PointLatLng(nord, ovest(1)), percorso, sud, ovest(1), nord, ovest(2)))
            ' The file marker is placed at the centre of its strip, while the overlay kinds are
            ' anchored at the north-west corner of theirs.
            marker.Markers.Add(New GMapCatastoFileMarker(New PointLatLng((nord + sud) / 2, (ovest(2) + ovest(3)) / 2), percorso, sud, ovest(2), nord, ovest(3)))
            marker.Markers.Add(New GMapImageOverlay(New PointLatLng(nord, ovest(3)), New PointLatLng(sud, ovest(4)), immagine, mappa))
            marker.Polygons.Add(New GMapTexturedPolygon(New List(Of PointLatLng) From {
                New PointLatLng(nord, ovest(4)), New PointLatLng(nord, ovest(5)), New PointLatLng(sud, ovest(5)), New PointLatLng(sud, ovest(4))}, "poligono", immagine))
            mappa.Overlays.Add(marker)

            Dim finestra As New Form With {.Text = comune.Nome & " (" & comune.CodiceBelfiore & ")", .ClientSize = New Size(900, 700)}
            finestra.Controls.Add(mappa)
            ' The zoom is set on Shown, after the map has its docked size. The route through the
            ' north-west and south-east corners makes the whole box of the town fit.
            AddHandler finestra.Shown, Sub() mappa.ZoomAndCenterRoute(New GMapRoute({New PointLatLng(nord, ovest(0)), New PointLatLng(sud, ovest(5))}, comune.Nome))
            Application.Run(finestra)
        End Using
        Return 0
    End Function

End Module
