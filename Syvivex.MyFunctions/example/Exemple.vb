' Example caller of Syvivex.MyFunctions: converts two written coordinates and prints the distance
' between them, writes a duration as TimeSpanControl shows it, and, given an FTP server, sends a
' file and prints the server's result.
' Usage: mono Syvivex.MyFunctions.Exemple.exe [HOST PORT USER PASSWORD FILE]
Imports Syvivex.MyFunctions

Module Exemple

    Sub Main(ByVal Arguments() As String)
        Dim Paris As GPS.Coordonnee = GPS.ConvertirEnDegresDecimal("48°51'24"" N", "2°21'03"" E")
        Dim Lyon As GPS.Coordonnee = GPS.ConvertirEnDegresDecimal("45°45.84' N", "4°50.142' E")
        Console.WriteLine("Paris " & Paris.Latitude & ", " & Paris.Longitude & " ; Lyon " & Lyon.Latitude & ", " & Lyon.Longitude)
        Console.WriteLine("Haversine : " & Math.Round(GPS.CalculerDistanceHaversine(Paris, Lyon)) & " m ; Pythagore : " & Math.Round(GPS.CalculerDistancePythagore(Paris, Lyon)) & " m")
        Console.WriteLine("Durée : " & Conversion.TimeSpanVersString(New TimeSpan(0, 1, 2, 3, 45), "hh : mm : ss . fff"))

        If Arguments.Length < 5 Then Exit Sub
        Dim Ftp As New FTP(Arguments(0), Integer.Parse(Arguments(1)), Arguments(2), Arguments(3), 10, True) With {.AfficherProgression = True}
        Dim Fin As New Threading.ManualResetEvent(False)
        AddHandler Ftp.TransfertProgression, Sub(Pourcentage) Console.WriteLine("FTP : " & Pourcentage & " %")
        AddHandler Ftp.ResultatCommande, Sub(CodeRetour, ReponseServeur)
                                             Console.WriteLine("FTP : code " & CodeRetour & vbCrLf & ReponseServeur)
                                             Fin.Set()
                                         End Sub
        Ftp.EnvoyerFichiers(Arguments(4), "/" & IO.Path.GetFileName(Arguments(4)))
        Fin.WaitOne()
        Ftp.FermerConnexion()
    End Sub

End Module
