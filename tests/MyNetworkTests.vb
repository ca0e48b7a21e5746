' Each test drives a network class the way a caller does, then waits on its buffers, events or
' client lists through Attendre, which pumps the message loop while the classes work. Clients are
' keyed by their remote IPEndPoint, and that key selects the buffer to read, trim or close.
' Sockets bind to loopback ports taken from PortLibre.
Imports Syvivex.MyNetwork

''' <summary>
''' Syvivex.MyNetwork at work as a caller uses it: the TCP server, the UDP client and the serial
''' port list, with a socat pseudo-terminal standing in for a device.
''' </summary>
<TestFixture>
Public Class MyNetworkTests

    <Test>
    Public Sub ServeurTcpRecoitRenvoieEtFermeLeClient()
        Dim Serveur As New ServeurTcp
        Dim Connectes As New Concurrent.ConcurrentQueue(Of IPEndPoint)
        Dim Deconnectes As New Concurrent.ConcurrentQueue(Of IPEndPoint)
        AddHandler Serveur.ClientConnect, Sub(sender, e) Connectes.Enqueue(e.IpDistanteEndPoint)
        AddHandler Serveur.ClientDisconnect, Sub(sender, e) Deconnectes.Enqueue(e.IpDistanteEndPoint)
        Serveur.Demarrer(PortLibre, "127.0.0.1")
        Using Client As New TcpClient("127.0.0.1", Serveur.PortLocal)
            Attendre(Function() Connectes.Count = 1)
            Dim Distant As IPEndPoint = Connectes.First
            ' The server keys the client by its remote endpoint, which is the client socket's
            ' local one.
            Assert.That(Distant.Port, [Is].EqualTo(CType(Client.Client.LocalEndPoint, IPEndPoint).Port))
            ' The first é is cut between two writes, which reach the server as two reads.
            Client.GetStream.Write(Text.Encoding.UTF8.GetBytes("bonjour été"), 0, 9)
            ' Only the 8 whole characters need to be there; the exact text awaited next shows the
            ' split é was rebuilt across the two reads, not decoded as two halves.
            Attendre(Function() Serveur.ObtenirBufferClient(Distant).Length >= 8)
            ' The remaining 4 bytes: the second half of é, then t and é.
            Client.GetStream.Write(Text.Encoding.UTF8.GetBytes("bonjour été"), 9, 4)
            Attendre(Function() Serveur.ObtenirBufferClient(Distant) = "bonjour été")
            ' Removes 8 characters from index 0, leaving é, t, é.
            Serveur.SupprimerBufferClient(Distant, 0, 8)
            Assert.That(Serveur.ObtenirBufferClient(Distant), [Is].EqualTo("été"))
            ' A range past the end empties the whole buffer.
            Serveur.SupprimerBufferClient(Distant, 1, 10)
            Assert.That(Serveur.ObtenirBufferClient(Distant), [Is].Empty)
            Serveur.EnvoyerDonnees("salut", Distant)
            Assert.That(Lire(Client, "salut"), [Is].EqualTo("salut"))
            ' The disconnect event is checked without waiting, so FermerClient raises it before
            ' returning, and the client leaves the connected list.
            Serveur.FermerClient(Distant)
            Assert.That(Deconnectes, [Is].EqualTo({Distant}))
            Assert.That(Serveur.ObtenirClientsConnectes, [Is].Empty)
            ' Readable with nothing available means the client's socket has seen the server close
            ' its side.
            Attendre(Function() Client.Client.Poll(0, SelectMode.SelectRead) AndAlso Client.Available = 0)
        End Using
        Serveur.Arreter()
        Assert.That(Serveur.Demarre, [Is].False)
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", Connectes.First.Port).Close())
    End Sub

    <Test>
    Public Sub ClientUdpGardeUnBufferParExpediteur()
        Dim Recepteur As New ClientUdp
        Dim Expediteur As New ClientUdp
        Dim Changements As Integer
        Recepteur.OuvrirConnexion(PortLibre, "127.0.0.1")
        AddHandler Recepteur.ClientsChanged, Sub() Threading.Interlocked.Increment(Changements)
        Expediteur.OuvrirConnexion(PortLibre, "127.0.0.1")
        ' The receiver keys each sender by the endpoint its datagrams come from, here loopback and
        ' the sender's bound port.
        Dim Source As New IPEndPoint(IPAddress.Loopback, Expediteur.PortLocal)
        Expediteur.EnvoyerDonnees("abc", "127.0.0.1", Recepteur.PortLocal)
        Expediteur.EnvoyerDonnees("déf", Recepteur.IpLocaleEndPoint)
        ' Both datagrams from the one sender land in a single buffer.
        Attendre(Function() Recepteur.ObtenirBufferClient(Source) = "abcdéf")
        Assert.That(Recepteur.ObtenirClientsConnectes, [Is].EqualTo({Source}))
        ' The client list changes once for the one new sender, not once per datagram.
        Assert.That(Changements, [Is].EqualTo(1))
        Recepteur.SupprimerBufferClient(Source, 0, 3)
        Assert.That(Recepteur.ObtenirBufferClient(Source), [Is].EqualTo("déf"))
        Recepteur.FermerClient(Source)
        Assert.That(Recepteur.ObtenirClientsConnectes, [Is].Empty)
        Recepteur.FermerConnexion()
        Assert.That(Recepteur.Connecte, [Is].False)
        Expediteur.FermerConnexion()
    End Sub

    <Test>
    Public Sub ClientUdpFiltreLExpediteurDistant()
        Dim Recepteur As New ClientUdp
        Dim Autorise As New ClientUdp
        Dim Autre As New ClientUdp
        Autorise.OuvrirConnexion(PortLibre, "127.0.0.1")
        Autre.OuvrirConnexion(PortLibre, "127.0.0.1")
        ' The extra address and port restrict the receiver to datagrams from Autorise alone.
        Recepteur.OuvrirConnexion(PortLibre, "127.0.0.1", "127.0.0.1", Autorise.PortLocal)
        Autre.EnvoyerDonnees("non", Recepteur.IpLocaleEndPoint)
        Autorise.EnvoyerDonnees("oui", Recepteur.IpLocaleEndPoint)
        Attendre(Function() Recepteur.ObtenirClientsConnectes.Length = 1)
        ' Gives any further datagram time to be counted before the list is checked for exactly one
        ' sender.
        Threading.Thread.Sleep(200)
        Assert.That(Recepteur.ObtenirClientsConnectes, [Is].EqualTo({Autorise.IpLocaleEndPoint}))
        Assert.That(Recepteur.ObtenirBufferClient(Autorise.IpLocaleEndPoint), [Is].EqualTo("oui"))
        Recepteur.FermerConnexion()
        Autorise.FermerConnexion()
        Autre.FermerConnexion()
    End Sub

    <Test>
    Public Sub PortsDisponiblesAvecUnPseudoTerminal()
        Const NOM As String = "/dev/ttyUSB97"
        ' socat links a raw pseudo-terminal at NOM, and PIPE echoes back whatever is written to
        ' it.
        Dim Socat As Process = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & NOM & " PIPE") With {.UseShellExecute = False})
        Try
            Attendre(Function() IO.File.Exists(NOM))
            Dim Tous() As String = Syvivex.MyNetwork.SerialPort.PortsDisponibles(False)
            Assert.That(Tous, Does.Contain(NOM))
            Assert.That(Tous, [Is].Ordered)
            ' Mono's serial port sets DTR on opening, which a pseudo-terminal refuses, so the test
            ' of opening leaves it out.
            Dim Ouvrables() As String = Syvivex.MyNetwork.SerialPort.PortsDisponibles(True)
            Assert.That(Ouvrables, Does.Not.Contain(NOM))
            Assert.That(Ouvrables, [Is].SubsetOf(Tous))
            ' Constructing and disposing a port on the pseudo-terminal's name completes without
            ' throwing.
            Call New Syvivex.MyNetwork.SerialPort(NOM, 9600).Dispose()
        Finally
            Socat.Kill()
            IO.File.Delete(NOM)
        End Try
    End Sub

End Class
