' Runs EliteRelay's FormMain through its My.Forms default instance against live loopback sockets.
' SetUp opens a TcpListener on a system-chosen port to act as the timing system, and builds a
' Parametres that points at it and at a free Race Monitor port. Each test then writes that
' Parametres to the settings file before the form is shown. It accepts the form's "$99" connection
' and connects TcpClients as Race Monitor displays. TearDown closes every FormMain and clears the
' default instance, so the next test builds a new form from the file written just before.
Imports EliteRelay.My

''' <summary>
''' EliteRelay at work through FormMain as the program runs it: the default instance from My.Forms,
''' shown, with a local listener as timing system and TCP clients as Race Monitor displays.
''' </summary>
<TestFixture>
Public Class FormMainTests

    ''' <summary>
    ''' One race information block between its begin and end markers. The block has no character
    ''' outside ASCII.
    ''' </summary>
    Private Const COURSE As String = "*** RACE INFORMATION BEGIN ***" & vbCrLf & "1;Finale A;Circuit;1.2 km;65432;600000;10;GREEN FLAG" & vbCrLf & "*** RACE INFORMATION END ***" & vbCrLf
    ''' <summary>
    ''' Two result rows, each with thirteen fields separated by semicolons. The É of the first team
    ''' name is the first byte outside ASCII in COURSE &amp; RESULTATS, which the cut in
    ''' TramesEnDeuxMorceauxSontRelayeesAuxClients relies on.
    ''' </summary>
    Private Const RESULTATS As String = "*** RESULTS BEGIN ***" & vbCrLf &
        "3f2504e0-4f89-11d3-9a0c-0305e82c3301;12;1;DUPONT Jean;FRA;Senior;Équipe A;5;312345;3;61234;62001;1" & vbCrLf &
        "9d8c7b6a-5f4e-4d3c-8b2a-1f0e9d8c7b6a;21;3;LEROY Luc;FRA;Junior;Equipe C;0;2000000000;0;2000000000;0;3" & vbCrLf &
        "*** RESULTS END ***" & vbCrLf

    Private _Chronometrage As TcpListener
    Private _Parametres As Parametres
    ''' <summary>
    ''' Every socket a test opens is kept here, so TearDown closes it even after a failed assertion.
    ''' </summary>
    Private _Clients As New List(Of TcpClient)

    <SetUp>
    Public Sub Preparer()
        ' Port 0 lets the system pick a free port, so tests do not collide with a port already in
        ' use.
        _Chronometrage = New TcpListener(IPAddress.Loopback, 0)
        _Chronometrage.Start()
        _Parametres = New Parametres With {.ChronometrageAdressePort = CType(_Chronometrage.LocalEndpoint, IPEndPoint).Port, .RaceMonitorPort = PortLibre()}
    End Sub

    <TearDown>
    Public Sub Fermer()
        ' Closing, unlike disposing, runs FormClosing, which closes both connections.
        Application.OpenForms.OfType(Of FormMain).ToList.ForEach(Sub(Form) Form.Close())
        ' Clearing the default instance makes the next access to My.Forms.FormMain create a new
        ' form.
        MyProject.Forms.FormMain = Nothing
        _Clients.ForEach(Sub(Client) Client.Close())
        _Clients.Clear()
        _Chronometrage.Stop()
    End Sub

    Private Function Demarrer() As FormMain
        ' The file is written before the default instance is first touched.
        Parametres.Ecrire(_Parametres)
        MyProject.Forms.FormMain.Show()
        Return MyProject.Forms.FormMain
    End Function

    ''' <summary>
    ''' Accepts EliteRelay's connection and checks that it announces itself with "$99".
    ''' </summary>
    Private Function AccepterChronometrage() As TcpClient
        ' AcceptTcpClient runs only once a connection is pending.
        Attendre(Function() _Chronometrage.Pending)
        Dim Chronometrage As TcpClient = _Chronometrage.AcceptTcpClient
        _Clients.Add(Chronometrage)
        ' The first bytes received must be exactly "$99" followed by CR LF, with nothing before
        ' them.
        Assert.That(Lire(Chronometrage, vbCrLf), [Is].EqualTo("$99" & vbCrLf))
        Return Chronometrage
    End Function

    Private Function ConnecterClient(ByVal Form As FormMain) As TcpClient
        Dim Client As New TcpClient("127.0.0.1", _Parametres.RaceMonitorPort)
        _Clients.Add(Client)
        Dim Port As String = CType(Client.Client.LocalEndPoint, IPEndPoint).Port.ToString
        ' The form lists each client's port in the second column of lvClients. Matching the
        ' client's local port proves the form registered this very socket before the test goes on.
        Attendre(Function() Form.lvClients.Items.Cast(Of ListViewItem).Any(Function(Item) Item.SubItems(1).Text = Port))
        Return Client
    End Function

    Private Sub Envoyer(ByVal Client As TcpClient, ByVal Texte As String)
        Dim Octets() As Byte = Text.Encoding.UTF8.GetBytes(Texte)
        Client.GetStream.Write(Octets, 0, Octets.Length)
    End Sub

    <Test>
    Public Sub ConnexionChronometrageEnvoie99EtSeReconnecteApresCoupure()
        Dim Form As FormMain = Demarrer()
        ' Closing the first accepted connection acts as a cut. A second accept then shows that the
        ' form connected again by itself.
        AccepterChronometrage().Close()
        AccepterChronometrage()
        Assert.That(Form.tsslChronometrage.Text, Does.Contain("127.0.0.1:" & _Parametres.ChronometrageAdressePort))
    End Sub

    <Test>
    Public Sub TramesEnDeuxMorceauxSontRelayeesAuxClients()
        Dim Form As FormMain = Demarrer()
        Dim Chronometrage As TcpClient = AccepterChronometrage()
        Dim Client As TcpClient = ConnecterClient(Form)
        ' The first line a newly connected display receives begins with "$I,".
        Assert.That(Lire(Client, vbCrLf), Does.StartWith("$I,"))
        ' The cut falls between the two bytes of the É.
        Dim Trames() As Byte = Text.Encoding.UTF8.GetBytes(COURSE & RESULTATS)
        ' In UTF-8, É is the byte C3 followed by one more byte. Adding 1 ends the first write just
        ' after C3, so the character reaches the form in two reads.
        Dim Coupure As Integer = Array.IndexOf(Trames, CByte(&HC3)) + 1
        Chronometrage.GetStream.Write(Trames, 0, Coupure)
        Dim Recu As String = Lire(Client, "$F,")
        ' The assertion requires that no "$B," line reaches the display while the results block is
        ' still cut in two.
        Assert.That(Recu, Does.Not.Contain("$B,"))
        Chronometrage.GetStream.Write(Trames, Coupure, Trames.Length - Coupure)
        Recu = Lire(Client, "$H,2,")
        For Each Ligne As String In {"$B,1,""Finale A""", "$E,""Circuit"",""1.2 km""", "$C,1,""Senior""", "$C,2,""Junior""", "$A,", "$COMP,", """Équipe A""", "$G,1,", "$J,", "$G,2,"}
            Assert.That(Recu, Does.Contain(Ligne))
        Next
        ' The pattern accepts any seconds in the clock fields, because their values depend on when
        ' the line is produced.
        Assert.That(Lire(Client, """Green """), Does.Match("\$F,10,""00:09:\d\d"",""\d\d:\d\d:\d\d"",""00:01:\d\d"",""Green """))
    End Sub

    <Test>
    Public Sub MenusInitialisationEtRafraichirEnvoientAuxClients()
        Dim Form As FormMain = Demarrer()
        Envoyer(AccepterChronometrage(), COURSE & RESULTATS)
        Dim Client As TcpClient = ConnecterClient(Form)
        Lire(Client, "$F,")
        ' Both menu commands are driven with PerformClick. Each must send new lines to the
        ' displays already connected.
        Form.tsmiRaceMonitorRafraichir.PerformClick()
        Assert.That(Lire(Client, "$COMP,"), Does.Contain("$B,1,""Finale A"""))
        Form.tsbRaceMonitorInitialisation.PerformClick()
        Assert.That(Lire(Client, "$I,"), Does.Contain("$I,"))
    End Sub

    <Test>
    Public Sub ClientsLimitesEtRetiresQuandIlsPartent()
        _Parametres.RaceMonitorNombreClientsMax = 1
        Dim Form As FormMain = Demarrer()
        AccepterChronometrage()
        Dim Client As TcpClient = ConnecterClient(Form)
        Try
            ' A connection over the limit of one may be refused outright or closed by the form.
            ' The SocketException catch accepts either outcome, and in both cases the list must
            ' still hold one client.
            _Clients.Add(New TcpClient("127.0.0.1", _Parametres.RaceMonitorPort))
            Lire(Client, "$F,")
        Catch ex As SocketException
        End Try
        Assert.That(Form.lvClients.Items.Count, [Is].EqualTo(1))
        Client.Close()
        ' Closing the display's socket must remove its row and set the client count label to "0".
        Attendre(Function() Form.lvClients.Items.Count = 0)
        Assert.That(Form.tsslRaceMonitorNombreClientsValeur.Text, [Is].EqualTo("0"))
    End Sub

    <Test>
    Public Sub LangueBornesEtColonnesGardeesApresRedemarrage()
        Dim Form As FormMain = Demarrer()
        AccepterChronometrage()
        Assert.That(Form.tsmiOutils.Text, [Is].EqualTo("Outils"))
        ' The language menu items carry their culture code in Tag. Clicking "en" must translate
        ' menus and column headers at once.
        Form.tsmiLangue.DropDownItems.Cast(Of ToolStripItem).First(Function(Item) CStr(Item.Tag) = "en").PerformClick()
        Assert.That(Form.tsmiOutils.Text, [Is].EqualTo("Tools"))
        Assert.That(Form.cClientsPort.Text, [Is].EqualTo("Port"))
        Form.Bounds = New Rectangle(20, 30, 700, 500)
        Form.cClientsAdresseIp.Width = 123
        ' The form is closed and rebuilt, so the new instance must restore the language, the
        ' bounds and the column width set here.
        Form.Close()
        MyProject.Forms.FormMain = Nothing
        Form = MyProject.Forms.FormMain
        Form.Show()
        AccepterChronometrage()
        Assert.That(Form.tsmiOutils.Text, [Is].EqualTo("Tools"))
        Assert.That(Form.Bounds, [Is].EqualTo(New Rectangle(20, 30, 700, 500)))
        Assert.That(Form.cClientsAdresseIp.Width, [Is].EqualTo(123))
    End Sub

    <Test>
    Public Sub ReseauOkEnregistreEtRouvreLesConnexions()
        Dim Form As FormMain = Demarrer()
        AccepterChronometrage()
        Dim Parti As String = CType(ConnecterClient(Form).Client.LocalEndPoint, IPEndPoint).Port.ToString
        Dim NouveauChronometrage As New TcpListener(IPAddress.Loopback, 0)
        NouveauChronometrage.Start()
        Dim NouveauPort As Integer = CType(NouveauChronometrage.LocalEndpoint, IPEndPoint).Port
        Dim NouveauPortRaceMonitor As Integer = PortLibre()
        ' The handler for FormReseau is registered before the menu click that opens the dialog.
        QuandOuvert(Of FormReseau)(Sub(Reseau)
                                       Reseau.ipChronometrageAdresseIp.Text = "127.000.000.001"
                                       Reseau.numChronometragePort.Value = NouveauPort
                                       Reseau.numRaceMonitorPort.Value = NouveauPortRaceMonitor
                                       Reseau.btOk.PerformClick()
                                   End Sub)
        Form.tsmiReseau.PerformClick()
        ' OK must update the settings held by the form and also write them to the file read by
        ' Parametres.Lire.
        Assert.That(Form.Parametres.ChronometrageAdressePort, [Is].EqualTo(NouveauPort))
        Assert.That(Parametres.Lire.RaceMonitorPort, [Is].EqualTo(NouveauPortRaceMonitor))
        _Chronometrage.Stop()
        ' The new listener replaces the field, so AccepterChronometrage and TearDown both act on
        ' it.
        _Chronometrage = NouveauChronometrage
        AccepterChronometrage()
        _Parametres.RaceMonitorPort = NouveauPortRaceMonitor
        ConnecterClient(Form)
        ' The display connected before OK is no longer listed. Combined with a count of "1", this
        ' shows the Race Monitor side was reopened on the new port.
        Assert.That(Form.lvClients.Items.Cast(Of ListViewItem).Select(Function(Item) Item.SubItems(1).Text), Does.Not.Contain(Parti))
        Assert.That(Form.tsslRaceMonitorNombreClientsValeur.Text, [Is].EqualTo("1"))
    End Sub

    <Test>
    Public Sub ReseauAnnulerNeChangeRien()
        Dim Form As FormMain = Demarrer()
        AccepterChronometrage()
        QuandOuvert(Of FormReseau)(Sub(Reseau)
                                       Reseau.numChronometragePort.Value = 1
                                       Reseau.chkRaceMonitorActiver.Checked = False
                                       Reseau.btAnnuler.PerformClick()
                                   End Sub)
        Form.tsmiReseau.PerformClick()
        Assert.That(Form.Parametres.ChronometrageAdressePort, [Is].EqualTo(_Parametres.ChronometrageAdressePort))
        Assert.That(Form.Parametres.RaceMonitorActiver, [Is].True)
    End Sub

    <Test>
    Public Sub ConnexionRefuseeAfficheLErreurEtLEcritDansLeJournal()
        ' With the listener stopped, the form's connection is refused. The first Form that opens
        ' is taken as the message box, and its title is recorded before it is closed.
        _Chronometrage.Stop()
        Dim Titre As String = Nothing
        QuandOuvert(Of Form)(Sub(Message)
                                 Titre = Message.Text
                                 Message.Close()
                             End Sub)
        Demarrer()
        Attendre(Function() Titre IsNot Nothing)
        Assert.That(Titre, [Is].EqualTo("Erreur"))
        ' The log entry must name the method where the refusal was caught.
        Assert.That(IO.File.ReadAllText(Syvivex.MyTrace.TraceApp.Fichier), Does.Contain("FormMain.OuvrirConnexionChronometrage"))
    End Sub

    <Test>
    Public Sub SynchroHorlogeLaisseVideUnTempsEcouleInconnu()
        Dim Course As New RaceMonitor With {.CourseEnCours = True}
        Course.DonneesTempsCourse(New TimeSpan(10, 0, 0), TimeSpan.FromSeconds(2))
        ' With a 10 h value and a 2 s value, the line must keep empty the fields on either side of
        ' "10:00:00".
        Assert.That(Course.ObtenirDonneesTempsCourse, Does.StartWith("$F,,"""",""10:00:00"","""","))
    End Sub

End Class
