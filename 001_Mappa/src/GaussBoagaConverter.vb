Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations
Imports System.Globalization

Module GaussBoagaConverter

    ''' <summary>
    ''' Takes WGS84 degrees and returns (Est, Nord) in metres. The coordinate systems and
    ''' transformation are rebuilt on every call.
    ''' </summary>
    Public Function ConvertWgs84ToGaussBoaga(latitude As Double, longitude As Double) As (Double, Double)


        Dim wgs84Wkt As String = "GEOGCS[""WGS 84"",DATUM[""WGS_1984"",SPHEROID[""WGS 84"",6378137,298.257223563]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]]"

        ' Sistema di coordinate Monte Mario Gauss-Boaga.
        ' Per l'Italia si usano Fuso Ovest (Italy zone 1) e Fuso Est (Italy zone 2).
        Dim gaussBoagaWkt As String = ""

        ' Il datum Monte Mario porta i parametri di Helmert verso WGS84 (TOWGS84, Italia peninsulare).
        ' Il fuso viene scelto in base alla longitudine: sotto i 12° E Fuso Ovest, altrimenti Fuso Est.
        If longitude < 12.0 Then ' Fuso Ovest
            ' West zone: central meridian 9°, false easting 1500000, so a point on 9° E gets an X
            ' of about 1500000 m. Longitude exactly 12.0 falls into the East zone.
            gaussBoagaWkt = "PROJCS[""Monte Mario / Italy zone 1"",GEOGCS[""Monte Mario"",DATUM[""Monte_Mario"",SPHEROID[""International 1924"",6378388,297],TOWGS84[-104.1,-49.1,-9.9,0.971,-2.917,0.714,-11.68]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""latitude_of_origin"",0],PARAMETER[""central_meridian"",9],PARAMETER[""scale_factor"",0.9996],PARAMETER[""false_easting"",1500000],PARAMETER[""false_northing"",0],UNIT[""metre"",1]]"
        Else ' Fuso Est
            ' East zone: central meridian 15°, false easting 2520000; X values near 2.5 million
            ' identify this zone.
            gaussBoagaWkt = "PROJCS[""Monte Mario / Italy zone 2"",GEOGCS[""Monte Mario"",DATUM[""Monte_Mario"",SPHEROID[""International 1924"",6378388,297],TOWGS84[-104.1,-49.1,-9.9,0.971,-2.917,0.714,-11.68]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""latitude_of_origin"",0],PARAMETER[""central_meridian"",15],PARAMETER[""scale_factor"",0.9996],PARAMETER[""false_easting"",2520000],PARAMETER[""false_northing"",0],UNIT[""metre"",1]]"
        End If


        Dim csFactory As New CoordinateSystemFactory()

        ' Creazione dei sistemi di coordinate sorgente (WGS84) e destinazione (Gauss-Boaga)
        Dim wgs84Cs As CoordinateSystem = csFactory.CreateFromWkt(wgs84Wkt)
        Dim gaussBoagaCs As CoordinateSystem = csFactory.CreateFromWkt(gaussBoagaWkt)

        ' Inizializza la fabbrica per le trasformazioni
        Dim ctFactory As New CoordinateTransformationFactory()

        ' Ottieni la trasformazione di coordinate
        Dim transform As ICoordinateTransformation = ctFactory.CreateFromCoordinateSystems(wgs84Cs, gaussBoagaCs)

        ' Esegui la trasformazione
        ' MathTransform.Transform richiede un array di coordinate (doppi), quindi passiamo Longitude e Latitude.
        ' La trasformazione restituisce un array di coordinate (X, Y).
        Dim sourceCoords As Double() = {longitude, latitude}
        ' Input order is x then y, that is longitude first.
        Dim targetCoords As Double() = transform.MathTransform.Transform(sourceCoords)

        Return (targetCoords(0), targetCoords(1)) ' (X, Y)
    End Function

    ''' <summary>
    ''' Expects "lat,lon" with dot decimals and fills Form1's text boxes. Invalid or partial input
    ''' returns silently, leaving the boxes unchanged.
    ''' </summary>
    Public Sub ConvertiEStampa(stringaGmap As String)
        ' Controllo di sicurezza: splittiamo solo se c'è una virgola
        ' e se la stringa ha senso
        If String.IsNullOrWhiteSpace(stringaGmap) OrElse Not stringaGmap.Contains(",") Then
            Return ' Esce dalla funzione senza tentare nulla di pericoloso
        End If

        ' 1. Dividiamo la stringa
        Dim parti As String() = stringaGmap.Split(","c)

        Dim lat As Double
        Dim lon As Double

        ' 2. Usiamo TryParse invece di Parse.
        ' TryParse non va in errore, restituisce True se ce la fa, False se non ce la fa.
        ' NumberStyles.Any accetta qualsiasi formato numerico
        Dim parsingLatOk As Boolean = Double.TryParse(parti(0).Trim(), System.Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, lat)
        ' parti(1) always exists because the input was checked for a comma above.
        Dim parsingLonOk As Boolean = Double.TryParse(parti(1).Trim(), System.Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, lon)
        ' 3. Facciamo i calcoli SOLO se entrambi hanno avuto successo
        If parsingLatOk And parsingLonOk Then

            Dim risultato = ConvertWgs84ToGaussBoaga(lat, lon)

            ' F2 keeps two decimals, formatted with the current culture's separator.
            Form1.TextBox2.Text = "Est (X): " & risultato.Item1.ToString("F2") & " m"
            Form1.TextBox3.Text = "Nord (Y): " & risultato.Item2.ToString("F2") & " m"
        End If

        ' Se siamo arrivati qui senza convertire le coordinate, non facciamo nulla.
        ' L'utente magari sta ancora scrivendo!

    End Sub

End Module
