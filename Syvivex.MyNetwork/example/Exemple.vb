' Example caller of Syvivex.MyNetwork: a ServeurTcp that answers each line in capitals, a ClientTcp
' that sends it one line and prints the answer, a ClientUdp that sends itself a datagram, and the
' serial ports of this machine. Usage: mono Syvivex.MyNetwork.Exemple.exe [PORT]
Imports Syvivex.MyNetwork

Module Exemple

    Private WithEvents _Serveur As New ServeurTcp
    Private WithEvents _Client As New ClientTcp
    Private _Reponse As New Threading.ManualResetEvent(False)

    Sub Main(ByVal Arguments() As String)
        Dim Port As Integer = If(Arguments.Length > 0, Integer.Parse(Arguments(0)), 50100)
        _Serveur.Demarrer(Port, "127.0.0.1")
        _Client.OuvrirConnexion("127.0.0.1", Port, 0)
        _Client.EnvoyerDonnees("bonjour" & vbCrLf)
        _Reponse.WaitOne(5000)
        _Client.FermerConnexion()
        _Serveur.Arreter()

        Dim Udp As New ClientUdp
        Udp.OuvrirConnexion(Port, "127.0.0.1")
        Udp.EnvoyerDonnees("datagramme", Udp.IpLocaleEndPoint)
        Threading.Thread.Sleep(500)
        Console.WriteLine("UDP reçu de " & Udp.IpLocaleEndPoint.ToString & " : " & Udp.ObtenirBufferClient(Udp.IpLocaleEndPoint))
        Udp.FermerConnexion()

        Console.WriteLine("Ports série : " & String.Join(", ", SerialPort.PortsDisponibles(False)))
    End Sub

    Private Sub Serveur_DataReceived(ByVal sender As Object, ByVal e As IpEventArgs) Handles _Serveur.DataReceived
        Dim Texte As String = _Serveur.ObtenirBufferClient(e.IpDistanteEndPoint)
        If Not Texte.EndsWith(vbCrLf) Then Exit Sub
        _Serveur.SupprimerBufferClient(e.IpDistanteEndPoint)
        Console.WriteLine("Serveur TCP, reçu de " & e.IpDistanteEndPoint.ToString & " : " & Texte.TrimEnd)
        _Serveur.EnvoyerDonnees(Texte.ToUpper, e.IpDistanteEndPoint)
    End Sub

    Private Sub Client_DataReceived(ByVal sender As Object, ByVal e As IpEventArgs) Handles _Client.DataReceived
        If Not _Client.ObtenirBuffer.EndsWith(vbCrLf) Then Exit Sub
        Console.WriteLine("Client TCP, réponse : " & _Client.ObtenirBuffer.TrimEnd)
        _Reponse.Set()
    End Sub

End Module
