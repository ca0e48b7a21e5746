' Checks parsed coordinates and distances against worked values within small tolerances, and
' duration text against exact strings. Each FTP test body runs inside AvecServeurFtp, which passes
' it the port and home folder of a server that is alive only for that body. Every FTP call goes
' through Resultat, which turns the ResultatCommande event into a return value by pumping the
' message loop until the event fires.
Imports Syvivex.MyFunctions

''' <summary>
''' Syvivex.MyFunctions at work: GPS conversions and distances, the duration text of
''' TimeSpanControl, and FTP transfers against a pyftpdlib server on this machine.
''' </summary>
<TestFixture>
Public Class MyFunctionsTests

    <Test>
    Public Sub GpsConvertitLesExemplesDeSonCommentaire()
        ' Keys are inputs and values the decimal degrees expected: 42°22'10.6" gives 42 + 22/60 +
        ' 10.6/3600 = 42.369611, 42°22.177' gives 42 + 22.177/60 = 42.369616, and S, W or a
        ' leading minus makes the result negative.
        For Each Exemple As KeyValuePair(Of String, Double) In New Dictionary(Of String, Double) From {
                {"", 0}, {"42,38406", 42.38406}, {"042°22'10.6"" N", 42.369611}, {"42°22'10.6"" S", -42.369611},
                {"42°22'10.60 W", -42.369611}, {"42°22.177'N", 42.369616}, {"42 E", 42}, {"-1.2345", -1.2345},
                {"-0°22'10.6"" W", -0.369611}, {"+0°22.177' E", 0.369616}, {"4222.177", 42.369616}}
            ' The input doubles as the failure message; "4222.177" gives the same value as
            ' 42°22.177', so it is read as degrees followed by two digits of minutes.
            Assert.That(GPS.ConvertirEnDegresDecimal(Exemple.Key), [Is].EqualTo(Exemple.Value).Within(0.000001), Exemple.Key)
        Next
        ' 48 + 51/60 + 24/3600 = 48.856667 and 2 + 21/60 + 3/3600 = 2.350833, returned together in
        ' one Coordonnee.
        Dim Point As GPS.Coordonnee = GPS.ConvertirEnDegresDecimal("48°51'24"" N", "2°21'03"" E")
        Assert.That(Point.Latitude, [Is].EqualTo(48.856667).Within(0.000001))
        Assert.That(Point.Longitude, [Is].EqualTo(2.350833).Within(0.000001))
    End Sub

    <Test>
    Public Sub GpsDistances()
        Dim Paris As New GPS.Coordonnee With {.Latitude = 48.8566, .Longitude = 2.3522}
        Dim Lyon As New GPS.Coordonnee With {.Latitude = 45.764, .Longitude = 4.8357}
        ' The haversine result is in metres; Paris to Lyon comes to about 391.5 km, within 1 km.
        Assert.That(GPS.CalculerDistanceHaversine(Paris, Lyon), [Is].EqualTo(391500).Within(1000))
        ' At this range the flat Pythagorean estimate stays within 500 m of the haversine one.
        Assert.That(GPS.CalculerDistancePythagore(Paris, Lyon), [Is].EqualTo(GPS.CalculerDistanceHaversine(Paris, Lyon)).Within(500))
    End Sub

    <Test>
    Public Sub TimeSpanVersStringGardeLesPositionsDuFormat()
        Dim Valeur As New TimeSpan(0, 1, 2, 3, 45)
        ' Separators are copied as written and each field is padded to its letter count, so 45 ms
        ' under fff gives 045.
        Assert.That(Conversion.TimeSpanVersString(Valeur, "hh : mm : ss . fff"), [Is].EqualTo("01 : 02 : 03 . 045"))
        ' A leading minutes field holds the total minutes, and a shorter fraction keeps its width.
        Assert.That(Conversion.TimeSpanVersString(Valeur, "mmm:ss.f"), [Is].EqualTo("062:03.0"))
        ' One day and two hours give 26 in the leading hours field, and the text after the field
        ' comes out as \h.
        Assert.That(Conversion.TimeSpanVersString(New TimeSpan(1, 2, 0, 0), "hh\h"), [Is].EqualTo("26\h"))
    End Sub

    ''' <summary>
    ''' Runs pyftpdlib on a free local port with one user whose home is Dossier, for the length of
    ''' Action.
    ''' </summary>
    Private Sub AvecServeurFtp(ByVal Action As Action(Of Integer, String))
        ' A fresh random folder serves as the FTP home, so assertions can read uploaded files
        ' straight from disk.
        Dim Dossier As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)).FullName
        Dim Port As Integer = PortLibre()
        ' -w grants write access, -d sets the home folder, and -u and -P define the only login.
        Dim Serveur As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & Port & " -w -d " & Dossier & " -u coureur -P secret") With {.UseShellExecute = False, .RedirectStandardError = True})
        Try
            ' Until the server listens, a connect throws SocketException, so the wait retries
            ' until one succeeds.
            Attendre(Function()
                         Try
                             Call New TcpClient("127.0.0.1", Port).Close()
                             Return True
                         Catch ex As SocketException
                             Return False
                         End Try
                     End Function)
            Action(Port, Dossier)
        Finally
            ' Runs even when Action fails, so the server does not outlive the test and its folder
            ' is removed.
            Serveur.Kill()
            IO.Directory.Delete(Dossier, True)
        End Try
    End Sub

    ''' <summary>
    ''' Waits for the ResultatCommande event that ends the operation started by Commande.
    ''' </summary>
    Private Function Resultat(ByVal Ftp As FTP, ByVal Commande As Action) As KeyValuePair(Of Integer, String)
        Dim Recu As KeyValuePair(Of Integer, String)? = Nothing
        Dim Gestionnaire As FTP.ResultatCommandeEventHandler = Sub(Code, Reponse) Recu = New KeyValuePair(Of Integer, String)(Code, Reponse)
        ' Attached before Commande runs, so a result raised during the call itself is not missed.
        AddHandler Ftp.ResultatCommande, Gestionnaire
        Commande()
        ' Allows 30 seconds; on timeout Attendre fails the test, so Recu.Value is read only after
        ' the event has fired.
        Attendre(Function() Recu.HasValue, 30)
        ' Detached so later calls on the same FTP object cannot overwrite this result.
        RemoveHandler Ftp.ResultatCommande, Gestionnaire
        Return Recu.Value
    End Function

    <Test>
    Public Sub FtpEnvoieRemplaceEtTelecharge()
        AvecServeurFtp(Sub(Port, Dossier)
                           Dim Local As String = IO.Path.GetTempFileName
                           Dim Contenu As New String("x"c, 100000)
                           IO.File.WriteAllText(Local, "ancien")
                           Dim Ftp As New FTP("127.0.0.1", Port, "coureur", "secret", 10, True) With {.AfficherProgression = True}
                           Dim Progression As New Concurrent.ConcurrentQueue(Of Integer)
                           ' Progress values go into a ConcurrentQueue, which accepts enqueues
                           ' from any thread.
                           AddHandler Ftp.TransfertProgression, Sub(Pourcentage) Progression.Enqueue(Pourcentage)
                           ' FTP reply 250 means the requested file action completed.
                           Assert.That(Resultat(Ftp, Sub() Ftp.EnvoyerFichiers(Local, "/course.txt")).Key, [Is].EqualTo(250))
                           ' A second upload replaces the file through its .tmp and leaves no .tmp.
                           IO.File.WriteAllText(Local, Contenu)
                           Dim Envoi As KeyValuePair(Of Integer, String) = Resultat(Ftp, Sub() Ftp.EnvoyerFichiers(Local, "/course.txt"))
                           Assert.That(Envoi.Key, [Is].EqualTo(250))
                           ' The result text records the deletion of the old remote file.
                           Assert.That(Envoi.Value, Does.Contain("DeleteFile > /course.txt"))
                           Assert.That(IO.File.ReadAllText(IO.Path.Combine(Dossier, "course.txt")), [Is].EqualTo(Contenu))
                           Assert.That(IO.Directory.GetFiles(Dossier), [Has].Length.EqualTo(1))
                           Assert.That(Progression, [Is].Not.Empty.And.All.InRange(1, 100))
                           IO.File.Delete(Local)
                           ' 226 is the FTP reply for a completed data transfer.
                           Assert.That(Resultat(Ftp, Sub() Ftp.TelechargerFichiers({"/course.txt"}, {Local})).Key, [Is].EqualTo(226))
                           Assert.That(IO.File.ReadAllText(Local), [Is].EqualTo(Contenu))
                           Assert.That(Ftp.ConnexionEnCours, [Is].False)
                           ' A download cancelled during its first file leaves the next local file
                           ' alone.
                           Dim Suivant As String = IO.Path.GetTempFileName
                           IO.File.WriteAllText(Suivant, "ancien")
                           Ftp.TelechargerFichiers({"/course.txt", "/course.txt"}, {Local, Suivant})
                           Ftp.FermerConnexion()
                           Assert.That(IO.File.ReadAllText(Suivant), [Is].EqualTo("ancien"))
                           IO.File.Delete(Suivant)
                           IO.File.Delete(Local)
                       End Sub)
    End Sub

    <Test>
    Public Sub FtpTesterConnexionRapporteLeCodeDuServeur()
        AvecServeurFtp(Sub(Port, Dossier)
                           Dim Ftp As New FTP("127.0.0.1", Port, "coureur", "secret", 10, True)
                           ' A code from 100 to 299 is accepted here, though no /fichier.csv was
                           ' put in the server's folder.
                           Assert.That(Resultat(Ftp, Sub() Ftp.TesterConnexion("/fichier.csv")).Key, [Is].InRange(100, 299))
                           Assert.That(Ftp.ConnexionEnCours, [Is].False)
                           Dim Refuse As New FTP("127.0.0.1", Port, "coureur", "faux", 10, True)
                           Dim Echec As KeyValuePair(Of Integer, String) = Resultat(Refuse, Sub() Refuse.TesterConnexion("/"))
                           ' A refused login reports -1, and the response text carries the
                           ' server's 530 reply.
                           Assert.That(Echec.Key, [Is].EqualTo(-1))
                           Assert.That(Echec.Value, Does.Contain("530"))
                           ' A missing remote file fails the download in the same way.
                           Dim Local As String = IO.Path.GetTempFileName
                           Assert.That(Resultat(Ftp, Sub() Ftp.TelechargerFichiers("/absent.txt", Local)).Key, [Is].EqualTo(-1))
                           IO.File.Delete(Local)
                       End Sub)
    End Sub

End Class
