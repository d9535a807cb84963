Imports Foglio_mappa

Public Class ComuniTests

    <Theory>
    <InlineData("")>
    <InlineData("it-IT")>
    Async Function ComuniDalCsv_OrdinatiConOgniColonnaAlSuoPosto(cultura As String) As Task
        ' Il CSV usa il punto decimale anche dove la virgola è il separatore della cultura corrente.
        Dim prima = Globalization.CultureInfo.CurrentCulture
        ' The empty name selects the invariant culture and "it-IT" one whose decimal separator is
        ' the comma, so a loader that parsed by the current culture would misread values such as
        ' 41.655. The Finally puts the old culture back even when loading throws.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo(cultura)
        Dim comuni As List(Of ComuneData)
        Try
            comuni = Await New GeodatabaseManager().GetComuniItalianiAsync()
        Finally
            Globalization.CultureInfo.CurrentCulture = prima
        End Try

        Dim righe = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "comuni_italia_principali.csv"))
        ' The file's first line is a header, so there is one town per remaining line, and no item
        ' may come from the header's "Nome".
        Assert.Equal(righe.Length - 1, comuni.Count)
        Assert.DoesNotContain(comuni, Function(c) c.Nome = "Nome")
        ' The names must already come back in ascending order, not be sorted here.
        Assert.Equal(comuni.Select(Function(c) c.Nome).OrderBy(Function(n) n), comuni.Select(Function(c) c.Nome))
        Dim roma = comuni.Single(Function(c) c.Nome = "Roma")
        Assert.Equal("H501", roma.CodiceBelfiore)
        Assert.Equal(41.655, roma.LatMin)
        Assert.Equal(42.141, roma.LatMax)
        Assert.Equal(12.234, roma.LngMin)
        Assert.Equal(12.856, roma.LngMax)
    End Function

End Class
