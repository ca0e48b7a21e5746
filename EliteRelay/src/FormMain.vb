' Relays race timing broadcast data, read from a TCP client connection, to every client connected
' to a local TCP server, and shows the state of both links. Text that arrives on the broadcast
' connection is cut into framed blocks, queued to the form's thread and loaded into the shared
' RaceMonitor object. Its serialised data is then sent to the server's connected clients. A timer
' also pushes race-time data on each tick, measured with a stopwatch that runs only while a race
' is in progress. Settings are read in the constructor, connections are opened on Load, and
' settings are saved and both links closed on FormClosing.
Imports Syvivex
Imports Syvivex.MyFunctions
Imports Syvivex.MyNetwork
Imports Syvivex.MyTrace
Imports Syvivex.MyControls.BoxItem
Imports System.Threading

Public Class FormMain
    ''' <summary>
    ''' Filled by LireParametres during construction. It is written back to storage after a language
    ''' change, after the network dialog returns OK, and when the form closes.
    ''' </summary>
    Public Parametres As Parametres
    Private WithEvents _ClientBroadcast As ClientTcp
    Private WithEvents _ServeurRaceMonitor As ServeurTcp
    ''' <summary>
    ''' Index i in this list always matches row i of lvClients, because both are cleared together
    ''' and items are added or removed together. SupprimerClientRaceMonitor relies on this to remove
    ''' the list-view row by the same index.
    ''' </summary>
    Private _ClientsConnectesRaceMonitor As List(Of ClientConnecte)
    Private _RaceMonitor As RaceMonitor
    ''' <summary>
    ''' Started when a broadcast first shows a race running. Reset on each timer tick, so its
    ''' elapsed time is only the span since the previous tick. Reset again when a STOP status ends
    ''' the current race.
    ''' </summary>
    Private _MesureTemps As Stopwatch
    ''' <summary>
    ''' A total or best-lap time equal to this value is mapped to TimeSpan.MaxValue instead of being
    ''' converted from milliseconds.
    ''' </summary>
    Private Const TEMPS_MAX As Integer = 2000000000

    ''' <summary>
    ''' These delegate types match the handlers they wrap, so BeginInvoke can re-run those handlers
    ''' on the form's thread with the same arguments.
    ''' </summary>
    Public Delegate Sub DelegateDonneesBroadcastRecues(ByVal TypeBroadcast As EnumTypeBroadcast, ByVal Lignes() As String)
    Public Delegate Sub DelegateConnectionChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub DelegateDataReceived(ByVal sender As Object, ByVal e As IpEventArgs)
    Public Delegate Sub DelegateClientConnect(ByVal sender As Object, ByVal e As IpEventArgs)
    Public Delegate Sub DelegateClientDisconnect(ByVal sender As Object, ByVal e As IpEventArgs)

    ''' <summary>
    ''' Aucun marks a "***" header line that matches neither known begin marker; such a line is
    ''' skipped.
    ''' </summary>
    Enum EnumTypeBroadcast
        Aucun
        Course
        Classement
    End Enum

    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' Initialisation runs before the two global exception handlers are attached, so an
        ' exception thrown while reading settings or building menus does not reach them.
        Initialisation()
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Application_UnhandledException
        AddHandler Application.ThreadException, AddressOf Application_ThreadException
    End Sub

    Private Sub Application_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        EcrireException(DirectCast(e.ExceptionObject, System.Exception))
    End Sub

    Private Sub Application_ThreadException(sender As Object, e As ThreadExceptionEventArgs)
        EcrireException(e.Exception)
    End Sub

    ''' <summary>
    ''' The exception is always written to the trace; a message box is added only when
    ''' AfficherMessage is True, as the connection routines request.
    ''' </summary>
    Public Sub EcrireException(ByVal ex As System.Exception, Optional AfficherMessage As Boolean = False)
        TraceApp.Ecrire(ex)
        If AfficherMessage Then AfficherException(ex)
    End Sub

    Public Sub AfficherException(ByVal ex As Exception)
        MessageBox.Show(My.Resources.lang.MessageErreurSurvenue + vbCrLf + My.Resources.lang.MessageErreurSurvenue2 + vbCrLf + vbCrLf + ex.TargetSite.Name + vbCrLf + ex.Message, My.Resources.lang.Erreur, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub AfficherLanguesDisponible()
        ' Codes and Langues are parallel arrays: the name at index Cpt becomes the menu text and
        ' the code at the same index is stored in Tag.
        Dim Codes() As String = Langue.ObtenirLangues
        Dim Langues() As String = Langue.ObtenirNomLangues
        Dim Bitmap As Bitmap
        Dim Item As ToolStripMenuItem
        tsmiLangue.DropDownItems.Clear()
        For Cpt As Integer = 0 To Langues.Length - 1
            Try
                ' The flag image resource is named from the code, so a code X looks up
                ' "Langue_X16x16". A missing resource or a failed lookup leaves the item without
                ' an image.
                Bitmap = My.Resources.ResourceManager.GetObject("Langue_" & Codes(Cpt) & "16x16")
            Catch ex As Exception
                Bitmap = Nothing
            End Try
            Item = New ToolStripMenuItem(Langues(Cpt), Bitmap, AddressOf Langue_Click)
            Item.Tag = Codes(Cpt)
            tsmiLangue.DropDownItems.Add(Item)
        Next
    End Sub

    Private Sub ChangerLangue()
        ' The UI culture must change before AfficherTexteCulture runs, so the My.Resources.lang
        ' strings it reads come from the new language.
        My.Application.ChangeUICulture(Parametres.Langue)
        Dim Image As Bitmap
        Try
            Image = My.Resources.ResourceManager.GetObject("Langue_" & Parametres.Langue & "16x16")
        Catch ex As Exception
            Image = Nothing
        End Try
        tsmiLangue.Image = Image
        AfficherTexteCulture()
    End Sub

    Private Sub Langue_Click(sender As Object, e As EventArgs)
        Dim Mitem As ToolStripMenuItem = sender
        ' Tag holds the language code set by AfficherLanguesDisponible. The choice is saved at
        ' once rather than waiting for the form to close.
        Parametres.Langue = Mitem.Tag.ToString
        ChangerLangue()
        Parametres.Ecrire(Parametres)
    End Sub

    Private Sub Initialisation()
        DirectCast(ToolStripManager.Renderer, ToolStripProfessionalRenderer).RoundedEdges = False
        _ClientBroadcast = New ClientTcp
        _ServeurRaceMonitor = New ServeurTcp
        _ClientsConnectesRaceMonitor = New List(Of ClientConnecte)
        _RaceMonitor = New RaceMonitor
        _MesureTemps = New Stopwatch()
        ' Settings must be read before the language menu is built and ChangerLangue runs, because
        ' ChangerLangue uses Parametres.Langue. ChangerLangue also calls the status display
        ' routines, which read the client and server objects created above.
        LireParametres()
        AfficherLanguesDisponible()
        ChangerLangue()
    End Sub

    Private Sub LireParametres()
        Parametres = Parametres.Lire
        ' Rectangle.Empty means no saved bounds, so the designer size and centred position are
        ' kept. Saved bounds need a manual start position, which CenterScreen would override.
        If Parametres.FormMain <> System.Drawing.Rectangle.Empty Then
            StartPosition = FormStartPosition.Manual
            Bounds = Parametres.FormMain
        End If
        ' Each width is an integer tested as a Boolean, so a saved width of zero keeps the
        ' designer width.
        If Parametres.LargeurColonneAdresseIp Then cClientsAdresseIp.Width = Parametres.LargeurColonneAdresseIp
        If Parametres.LargeurColonnePort Then cClientsPort.Width = Parametres.LargeurColonnePort
        If Parametres.LargeurColonneDateHeureConnexion Then cClientsDateHeureConnexion.Width = Parametres.LargeurColonneDateHeureConnexion
    End Sub

    Private Sub EcrireParametres()
        ' Called from FormClosing before the connections are closed, so the current bounds and
        ' column widths are what LireParametres restores on the next start.
        Parametres.FormMain = Bounds
        Parametres.LargeurColonneAdresseIp = cClientsAdresseIp.Width
        Parametres.LargeurColonnePort = cClientsPort.Width
        Parametres.LargeurColonneDateHeureConnexion = cClientsDateHeureConnexion.Width
        Parametres.Ecrire(Parametres)
    End Sub

    Private Sub AfficherTitre()
        ' Version.ToString(3) keeps the first three parts of the version, for example 1.4.2 from
        ' 1.4.2.0.
        Text = My.Application.Info.AssemblyName + " (" + My.Application.Info.Version.ToString(3) + ") - " + My.Application.Info.CompanyName
    End Sub

    Private Sub AfficherTexteCulture()
        Dim ListeCulture As New List(Of IntItem)

        AfficherTitre()
        tsmiRaceMonitor.Text = My.Resources.lang.RaceMonitor
        tsmiRaceMonitorInitialisation.Text = My.Resources.lang.Initialisation
        tsmiRaceMonitorRafraichir.Text = My.Resources.lang.Rafraichir
        tsmiOutils.Text = My.Resources.lang.Outils
        tsmiReseau.Text = My.Resources.lang.Reseau
        tsmiLangue.Text = My.Resources.lang.Langue
        tsbRaceMonitorInitialisation.Text = My.Resources.lang.Initialisation
        tsbRaceMonitorRafraichir.Text = My.Resources.lang.Rafraichir
        cClientsAdresseIp.Text = My.Resources.lang.AdresseIp
        cClientsPort.Text = My.Resources.lang.Port
        cClientsDateHeureConnexion.Text = My.Resources.lang.Connexion
        ' The connection status labels include localised text, so they are rebuilt on every
        ' language change as well as on connection events.
        AfficherEtatConnexionChronometrage()
        AfficherEtatConnexionRaceMonitor()
        tsslRaceMonitorNombreClients.Text = My.Resources.lang.Clients + " :"
    End Sub

    Private Sub FormMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Connections open on Load, after the constructor has read the settings that supply their
        ' addresses and ports.
        OuvrirConnexionChronometrage()
        OuvrirConnexionRaceMonitor()
    End Sub

    Private Sub FormMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        EcrireParametres()
        FermerConnexionChronometrage()
        FermerConnexionRaceMonitor()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim TempsCourse As TimeSpan
        Dim EnvoyerDonnees As String
        If _RaceMonitor.CourseEnCours Then
            ' ElapsedMilliseconds is divided as a Double and CInt rounds half to even, so the
            ' value goes to the nearest whole second. For example, 1499 ms gives 1000 ms, 1600 ms
            ' gives 2000 ms, and 2500 ms gives 2000 ms.
            TempsCourse = TimeSpan.FromMilliseconds(CInt(_MesureTemps.ElapsedMilliseconds / 1000) * 1000)
            ' Resetting and restarting after each read means the next tick measures only the
            ' interval since this one.
            _MesureTemps.Reset()
            _MesureTemps.Start()
        Else
            TempsCourse = TimeSpan.Zero
        End If
        _RaceMonitor.DonneesTempsCourse(DateTime.Now.TimeOfDay, TempsCourse)
        EnvoyerDonnees = _RaceMonitor.ObtenirDonneesTempsCourse
        ' Race-time data is sent on every tick, whether or not a race is in progress; with no race
        ' the time passed is zero.
        EnvoyerDonneesClientsRaceMonitor(EnvoyerDonnees)
    End Sub

    Private Sub tsmiRaceMonitorInitialisation_Click(sender As Object, e As EventArgs) Handles tsmiRaceMonitorInitialisation.Click, tsbRaceMonitorInitialisation.Click
        Dim Donnees As String
        _RaceMonitor.Initialisation()
        ' After a reset or refresh, ObtenirDonnees(False) is sent to all clients. A newly
        ' connected client is sent ObtenirDonnees(True) instead.
        Donnees = _RaceMonitor.ObtenirDonnees(False)
        EnvoyerDonneesClientsRaceMonitor(Donnees)
    End Sub

    Private Sub tsmiRaceMonitorRafraichir_Click(sender As Object, e As EventArgs) Handles tsmiRaceMonitorRafraichir.Click, tsbRaceMonitorRafraichir.Click
        Dim Donnees As String
        _RaceMonitor.Rafraichir()
        Donnees = _RaceMonitor.ObtenirDonnees(False)
        EnvoyerDonneesClientsRaceMonitor(Donnees)
    End Sub

    Private Sub tsmiReseau_Click(sender As Object, e As EventArgs) Handles tsmiReseau.Click
        Dim FormReseau As New FormReseau
        ' Only an OK result saves the settings and reopens both connections with them; the dialog
        ' is disposed either way.
        If FormReseau.ShowDialog = DialogResult.OK Then
            Parametres.Ecrire(Parametres)
            OuvrirConnexionChronometrage()
            OuvrirConnexionRaceMonitor()
        End If
        FormReseau.Close()
        FormReseau.Dispose()
    End Sub

#Region "Chronometrage"
    Private Sub OuvrirConnexionChronometrage()
        Try
            _ClientBroadcast.OuvrirConnexion(Parametres.ChronometrageAdresseIp, Parametres.ChronometrageAdressePort, 0)
        Catch ex As Exception
            EcrireException(ex, True)
        Finally
            ' The status label is refreshed whether the open succeeded or threw.
            AfficherEtatConnexionChronometrage()
        End Try
    End Sub

    Private Sub FermerConnexionChronometrage()
        Try
            ' The handler is removed before closing so that any ConnectionChanged raised while
            ' closing cannot reach EtatConnexionChronometrage, which would try to reopen the link.
            RemoveHandler _ClientBroadcast.ConnectionChanged, AddressOf ClientBroadcast_ConnectionChanged
            _ClientBroadcast.FermerConnexion()
        Catch ex As Exception
            EcrireException(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on each connection change. A connected link is sent a fixed command line; a dropped
    ''' link is reopened with the current settings. Failures are logged and shown, and the status
    ''' label is refreshed in every case.
    ''' </summary>
    Private Sub EtatConnexionChronometrage()
        Try
            If _ClientBroadcast.Connecte Then
                _ClientBroadcast.EnvoyerDonnees("$99" + vbCrLf)
            Else
                _ClientBroadcast.OuvrirConnexion(Parametres.ChronometrageAdresseIp, Parametres.ChronometrageAdressePort, 0)
            End If
        Catch ex As Exception
            EcrireException(ex, True)
        Finally
            AfficherEtatConnexionChronometrage()
        End Try
    End Sub

    Private Sub AfficherEtatConnexionChronometrage()
        tsslChronometrage.Text = My.Resources.lang.Chronometrage + " (" + Parametres.ChronometrageAdresseIp + ":" & Parametres.ChronometrageAdressePort & ")"
        If _ClientBroadcast.Connecte Then
            tsslChronometrage.Image = My.Resources.ConnexionValide16x16
        Else
            tsslChronometrage.Image = My.Resources.ConnexionInvalide16x16
        End If
    End Sub

    Private Sub ClientBroadcast_ConnectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _ClientBroadcast.ConnectionChanged
        If InvokeRequired Then
            ' Connection events can arrive off the form's thread. This handler then queues itself
            ' on the form's thread, so the status controls are only touched there.
            BeginInvoke(New DelegateConnectionChanged(AddressOf ClientBroadcast_ConnectionChanged), sender, e)
        Else
            EtatConnexionChronometrage()
        End If
    End Sub

    ''' <summary>
    ''' Scans the accumulated receive buffer for complete frames. A frame is a header line starting
    ''' with "***" and ending with CRLF, a body, and the matching end marker line. Each complete
    ''' known frame is split into non-empty lines and queued to the form's thread. Pos tracks how
    ''' much of the buffer has been fully consumed.
    ''' </summary>
    Private Sub ClientBroadcast_DataReceived(ByVal sender As Object, ByVal e As IpEventArgs) Handles _ClientBroadcast.DataReceived
        Try
            Dim Buffer As String = _ClientBroadcast.ObtenirBuffer
            Dim Pos As Integer = 0
            Dim Debut As Integer
            Dim Fin As Integer
            Dim Lignes() As String
            While Pos < Buffer.Length
                Debut = Buffer.IndexOf("***", Pos, StringComparison.Ordinal)
                If Debut = -1 Then Exit While
                ' The header line runs from its "***" up to the next CRLF; with no CRLF yet, the
                ' header is incomplete and scanning stops.
                Fin = Buffer.IndexOf(vbCrLf, Debut, StringComparison.Ordinal)
                If Fin = -1 Then Exit While
                Dim FinRequired As String
                Dim TypeTrame As String = Buffer.Substring(Debut, Fin - Debut)
                Dim TypeBroadcast As EnumTypeBroadcast
                If TypeTrame.StartsWith("*** RACE INFORMATION BEGIN ***", StringComparison.Ordinal) Then
                    TypeBroadcast = EnumTypeBroadcast.Course
                    FinRequired = "*** RACE INFORMATION END ***" + vbCrLf
                ElseIf TypeTrame.StartsWith("*** RESULTS BEGIN ***", StringComparison.Ordinal) Then
                    TypeBroadcast = EnumTypeBroadcast.Classement
                    FinRequired = "*** RESULTS END ***" + vbCrLf
                Else
                    TypeBroadcast = EnumTypeBroadcast.Aucun
                End If
                If Not TypeBroadcast = EnumTypeBroadcast.Aucun Then
                    Debut = Fin + 2
                    ' If the header ends exactly at the buffer end, the body has not arrived yet.
                    ' Pos is left before the header, so the header is scanned again on the next
                    ' receive.
                    If Debut >= Buffer.Length Then Exit While
                    Fin = Buffer.IndexOf(FinRequired, Debut, StringComparison.Ordinal)
                    ' Without its end marker the frame is incomplete and is kept whole in the
                    ' buffer. Any frames already consumed before it are still removed below.
                    If Fin = -1 Then Exit While
                    ' For example, "*** RESULTS BEGIN ***" CRLF "A;B" CRLF "*** RESULTS END ***"
                    ' CRLF gives a header end of 21 and a body start of 23. The end marker is
                    ' found at 28, so Pos becomes 49 and Lignes holds "A;B".
                    Pos = Fin + FinRequired.Length
                    Lignes = Buffer.Substring(Debut, Fin - Debut).Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                    ' The frame is always handed to the form's thread with BeginInvoke, so
                    ' RaceMonitor is only updated there.
                    BeginInvoke(New DelegateDonneesBroadcastRecues(AddressOf DonneesBroadcastRecues), TypeBroadcast, Lignes)
                Else
                    ' An unknown header line is skipped by moving past its CRLF.
                    Pos = Fin + 2
                End If
            End While
            ' Pos converts to True when it is non-zero, so the consumed prefix is removed only if
            ' at least one header was passed.
            If Pos Then _ClientBroadcast.SupprimerBuffer(0, Pos)
        Catch ex As Exception
            ' Parse errors are only traced, with no message box, because this handler runs for
            ' every receive.
            TraceApp.Ecrire(ex)
        End Try
    End Sub

    Private Sub DonneesBroadcastRecues(ByVal TypeBroadcast As EnumTypeBroadcast, ByVal Lignes() As String)
        If TypeBroadcast = EnumTypeBroadcast.Course Then
            ' Only the first line of a race frame is used, and it must split into exactly 8
            ' fields. A status of READY in field 7 is ignored.
            Dim Elements() As String = Lignes(0).Split(";"c)
            If Elements.Length = 8 AndAlso Not String.CompareOrdinal(Elements(7), "READY") = 0 Then
                Dim NumeroCourseBroadcast As Integer
                ' A race number that does not parse is treated as race 1.
                If Not Integer.TryParse(Elements(0), NumeroCourseBroadcast) Then
                    NumeroCourseBroadcast = 1
                End If
                If String.CompareOrdinal(Elements(7), "STOP") = 0 Then
                    ' STOP ends the race only if it names the race currently tracked; a STOP for
                    ' any other race number is ignored.
                    If NumeroCourseBroadcast = _RaceMonitor.NumeroCourseEnCours Then
                        _RaceMonitor.CourseEnCours = False
                        _MesureTemps.Reset()
                        Dim EtatDrapeau = RaceMonitor.EnumDrapeau.Damier
                        ' An empty name and TimeSpan.MinValue are passed where there is no value.
                        ' TimeSpan.MinValue marks a missing remaining time, as it does below.
                        _RaceMonitor.DonneesTempsCourse("", TimeSpan.MinValue, DateTime.Now.TimeOfDay, TimeSpan.MinValue, EtatDrapeau)
                    End If
                Else
                    ' A different race number, or a race that is not currently running, starts
                    ' from a fresh RaceMonitor state before the new values are stored.
                    If _RaceMonitor.NumeroCourseEnCours <> NumeroCourseBroadcast OrElse Not _RaceMonitor.CourseEnCours Then
                        _RaceMonitor.Initialisation()
                    End If
                    If Not _RaceMonitor.CourseEnCours Then
                        _RaceMonitor.CourseEnCours = True
                        _MesureTemps.Start()
                    End If
                    Dim TempsCourseBroadcast As Integer
                    Integer.TryParse(Elements(4), TempsCourseBroadcast)
                    ' Field 4 is in milliseconds and is rounded to whole seconds as in
                    ' Timer1_Tick. For example, 61500 gives 61.5, which CInt rounds to 62, giving
                    ' 62000 ms. A value that does not parse gives zero.
                    Dim TempsCourse As TimeSpan = TimeSpan.FromMilliseconds(CInt(TempsCourseBroadcast / 1000) * 1000)
                    Dim TempsRestant As TimeSpan
                    If Elements(5) = "" Then
                        TempsRestant = TimeSpan.MinValue
                    Else
                        ' The same variable is reused because TempsCourse has already been
                        ' computed. A value that does not parse gives a remaining time of zero.
                        Integer.TryParse(Elements(5), TempsCourseBroadcast)
                        TempsRestant = TimeSpan.FromMilliseconds(CInt(TempsCourseBroadcast / 1000) * 1000)
                    End If
                    Dim EtatDrapeau As RaceMonitor.EnumDrapeau
                    ' A status that matches none of these strings leaves EtatDrapeau at the enum's
                    ' default value.
                    If String.CompareOrdinal(Elements(7), "GREEN FLAG") = 0 OrElse String.CompareOrdinal(Elements(7), "YELLOW SECTOR") = 0 Then
                        EtatDrapeau = RaceMonitor.EnumDrapeau.Vert
                    ElseIf String.CompareOrdinal(Elements(7), "YELLOW FLAG") = 0 OrElse String.CompareOrdinal(Elements(7), "SAFETY CAR") = 0 Then
                        EtatDrapeau = RaceMonitor.EnumDrapeau.Jaune
                    ElseIf String.CompareOrdinal(Elements(7), "RED FLAG") = 0 Then
                        EtatDrapeau = RaceMonitor.EnumDrapeau.Rouge
                    ElseIf String.CompareOrdinal(Elements(7), "CHECKERED FLAG") = 0 Then
                        EtatDrapeau = RaceMonitor.EnumDrapeau.Damier
                    End If
                    ' The race frame only updates RaceMonitor. Its data reaches the clients
                    ' through the timer and through later results frames.
                    _RaceMonitor.DonneesCourse(NumeroCourseBroadcast, Elements(1))
                    _RaceMonitor.DonneesCircuit(Elements(2), Elements(3))
                    _RaceMonitor.DonneesTempsCourse(Elements(6), TempsRestant, DateTime.Now.TimeOfDay, TempsCourse, EtatDrapeau)
                End If
            End If
        ElseIf TypeBroadcast = EnumTypeBroadcast.Classement Then
            For Cpt As Integer = 0 To Lignes.Length - 1
                Dim Elements() As String = Lignes(Cpt).Split(";"c)
                ' Each results line must have exactly 13 fields; lines with any other count are
                ' skipped. Numeric fields that fail to parse become zero.
                If Elements.Length = 13 Then
                    ' A field 0 that is not a valid Guid throws here. That ends processing of the
                    ' remaining lines and skips the send below.
                    Dim UniqueId As Guid = New Guid(Elements(0))
                    Dim Transpondeur As Integer
                    Integer.TryParse(Elements(2), Transpondeur)
                    Dim Tour As Integer
                    Integer.TryParse(Elements(7), Tour)
                    Dim TempsTotal As TimeSpan
                    Dim TempsTotalBroadcast As Integer
                    Integer.TryParse(Elements(8), TempsTotalBroadcast)
                    If TempsTotalBroadcast <> TEMPS_MAX Then
                        TempsTotal = TimeSpan.FromMilliseconds(TempsTotalBroadcast)
                    Else
                        TempsTotal = TimeSpan.MaxValue
                    End If
                    Dim TourMeilleurTemps As Integer
                    Integer.TryParse(Elements(9), TourMeilleurTemps)
                    Dim MeilleurTemps As TimeSpan
                    Dim MeilleurTempsBroadcast As Integer
                    Integer.TryParse(Elements(10), MeilleurTempsBroadcast)
                    If MeilleurTempsBroadcast <> TEMPS_MAX Then
                        MeilleurTemps = TimeSpan.FromMilliseconds(MeilleurTempsBroadcast)
                    Else
                        MeilleurTemps = TimeSpan.MaxValue
                    End If
                    Dim TempsTour As TimeSpan
                    Dim TempsTourBroadcast As Integer
                    Integer.TryParse(Elements(11), TempsTourBroadcast)
                    ' The lap time has no TEMPS_MAX check, so it is always converted as
                    ' milliseconds.
                    TempsTour = TimeSpan.FromMilliseconds(TempsTourBroadcast)
                    Dim PositionDepart As Integer
                    Integer.TryParse(Elements(12), PositionDepart)
                    _RaceMonitor.DonneesConcurrent(UniqueId, Elements(1), Transpondeur, "", Elements(3), Elements(4), Elements(5), Elements(6))
                    _RaceMonitor.DonneesClassement(UniqueId, Tour, TempsTotal, TourMeilleurTemps, MeilleurTemps, PositionDepart)
                    _RaceMonitor.DonneesPassage(UniqueId, TempsTour, TempsTotal)
                End If
            Next
            ' All lines are applied first, then the full data is sent once to every connected
            ' client.
            Dim Donnees As String = _RaceMonitor.ObtenirDonnees(False)
            EnvoyerDonneesClientsRaceMonitor(Donnees)
        End If
    End Sub
#End Region

#Region "Race monitor"
    Private Sub OuvrirConnexionRaceMonitor()
        Try
            If Parametres.RaceMonitorActiver Then
                ' The client limit is applied on every open, including when the server is already
                ' running on the same port.
                _ServeurRaceMonitor.NombreClientsMaximum = Parametres.RaceMonitorNombreClientsMax
                ' Moving to another port closes the clients without ClientDisconnect, so the list is
                ' emptied here.
                If _ServeurRaceMonitor.PortLocal <> Parametres.RaceMonitorPort Then FermerConnexionRaceMonitor()
                ' Called both at Load and after the network dialog, so the server may already be
                ' running on this port when this is reached.
                _ServeurRaceMonitor.Demarrer(Parametres.RaceMonitorPort, "")
            Else
                ' Disabling the relay stops the server and empties the client list and its
                ' display.
                FermerConnexionRaceMonitor()
            End If
            AfficherEtatConnexionRaceMonitor()
        Catch ex As Exception
            EcrireException(ex, True)
        End Try
    End Sub

    Private Sub FermerConnexionRaceMonitor()
        Try
            _ServeurRaceMonitor.Arreter()
            ' The server's clients are dropped without ClientDisconnect events, so the list, its
            ' list-view rows and the count are reset here to stay in step.
            _ClientsConnectesRaceMonitor.Clear()
            lvClients.Items.Clear()
            tsslRaceMonitorNombreClientsValeur.Text = _ClientsConnectesRaceMonitor.Count.ToString
        Catch ex As Exception
            EcrireException(ex, True)
        End Try
    End Sub

    Private Sub AfficherEtatConnexionRaceMonitor()
        Dim IpLocale As New System.Text.StringBuilder
        Dim IpServeur As String = ""

        ' Only IPv4 addresses on non-loopback interfaces that are up are listed.
        For Each NetworkInterface As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
            If Not NetworkInterface.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Loopback AndAlso _
                NetworkInterface.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up AndAlso NetworkInterface.Supports(Net.NetworkInformation.NetworkInterfaceComponent.IPv4) Then
                For Each Uni As System.Net.NetworkInformation.UnicastIPAddressInformation In NetworkInterface.GetIPProperties.UnicastAddresses
                    If Uni.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                        If IpLocale.Length Then
                            IpLocale.Append(vbCrLf)
                            IpServeur = "0.0.0.0"
                        Else
                            IpServeur = Uni.Address.ToString
                        End If
                        IpLocale.Append(Uni.Address.ToString + " (" + NetworkInterface.Name + ")")
                    End If
                Next
            End If
        Next
        tsslRaceMonitor.Text = My.Resources.lang.RaceMonitor + " (" + IpServeur + ":" & Parametres.RaceMonitorPort & ")"
        tsslRaceMonitor.ToolTipText = IpLocale.ToString
        If _ServeurRaceMonitor.Demarre Then
            tsslRaceMonitor.Image = My.Resources.ConnexionValide16x16
        Else
            tsslRaceMonitor.Image = My.Resources.ConnexionInvalide16x16
        End If
    End Sub

    Private Sub ServeurTcpRaceMonitor_ClientConnect(ByVal sender As Object, ByVal e As IpEventArgs) Handles _ServeurRaceMonitor.ClientConnect
        If InvokeRequired Then
            BeginInvoke(New DelegateClientConnect(AddressOf ServeurTcpRaceMonitor_ClientConnect), sender, e)
        Else
            ' Runs on the form's thread, since it changes the client list and list view.
            AjouterClientRaceMonitor(New ClientConnecte(e.IpDistanteEndPoint))
        End If
    End Sub

    Private Sub ServeurTcpRaceMonitor_ClientDisconnect(ByVal sender As Object, ByVal e As IpEventArgs) Handles _ServeurRaceMonitor.ClientDisconnect
        If InvokeRequired Then
            BeginInvoke(New DelegateClientDisconnect(AddressOf ServeurTcpRaceMonitor_ClientDisconnect), sender, e)
        Else
            SupprimerClientRaceMonitor(e.IpDistanteEndPoint)
        End If
    End Sub

    Private Sub ServeurTcpRaceMonitor_DataReceived(ByVal sender As Object, ByVal e As IpEventArgs) Handles _ServeurRaceMonitor.DataReceived
        ' Text sent by clients is only written to the console; it does not change any state here.
        Console.WriteLine(_ServeurRaceMonitor.ObtenirBufferClient(e.IpDistanteEndPoint))
    End Sub

    ''' <summary>
    ''' Nothing is sent while the server is stopped. With an endpoint, only that client receives the
    ''' data; otherwise each client in the list does, in list order.
    ''' </summary>
    Private Sub EnvoyerDonneesClientsRaceMonitor(ByVal Donnees As String, Optional IpDistanteEndPoint As Net.IPEndPoint = Nothing)
        If _ServeurRaceMonitor.Demarre Then
            If IpDistanteEndPoint IsNot Nothing Then
                _ServeurRaceMonitor.EnvoyerDonnees(Donnees, IpDistanteEndPoint)
            Else
                For Cpt As Integer = 0 To _ClientsConnectesRaceMonitor.Count - 1
                    _ServeurRaceMonitor.EnvoyerDonnees(Donnees, _ClientsConnectesRaceMonitor(Cpt).IpDistanteEndPoint)
                Next
            End If
        End If
    End Sub

    Private Sub AjouterClientRaceMonitor(ByVal ClientConnecte As ClientConnecte)
        Dim Pos As Integer = RechercherClientRaceMonitor(ClientConnecte.IpDistanteEndPoint)
        ' A client whose endpoint is already listed is ignored, so a repeated connect event adds
        ' no duplicate row and no second send.
        If Pos = -1 Then
            _ClientsConnectesRaceMonitor.Add(ClientConnecte)
            ' The new client gets ObtenirDonnees(True) on its own endpoint before it appears in
            ' the list view.
            Dim Donnees As String = _RaceMonitor.ObtenirDonnees(True)
            EnvoyerDonneesClientsRaceMonitor(Donnees, ClientConnecte.IpDistanteEndPoint)
            Dim Item As New ListViewItem(ClientConnecte.IpDistanteEndPoint.Address.ToString)
            Item.SubItems.Add(ClientConnecte.IpDistanteEndPoint.Port.ToString)
            Item.SubItems.Add(ClientConnecte.DateHeureConnexion.ToShortDateString + " " + ClientConnecte.DateHeureConnexion.ToLongTimeString)
            ' Drawing is suspended around the change to limit list-view redraws.
            API.SuspendDrawing(lvClients)
            lvClients.Items.Add(Item)
            API.ResumeDrawing(lvClients)
            tsslRaceMonitorNombreClientsValeur.Text = _ClientsConnectesRaceMonitor.Count.ToString
        End If
    End Sub

    Private Sub SupprimerClientRaceMonitor(ByVal IpDistanteEndPoint As System.Net.IPEndPoint)
        Dim Pos As Integer = RechercherClientRaceMonitor(IpDistanteEndPoint)
        If Pos <> -1 Then
            _ClientsConnectesRaceMonitor.RemoveAt(Pos)
            API.SuspendDrawing(lvClients)
            ' Pos indexes both collections because their order is kept identical.
            lvClients.Items.RemoveAt(Pos)
            API.ResumeDrawing(lvClients)
            tsslRaceMonitorNombreClientsValeur.Text = _ClientsConnectesRaceMonitor.Count.ToString
        End If
    End Sub

    Private Function RechercherClientRaceMonitor(ByVal IpDistanteEndPoint As Net.IPEndPoint) As Integer
        For Cpt As Integer = 0 To _ClientsConnectesRaceMonitor.Count - 1
            ' Endpoints are compared with IPEndPoint.Equals, which matches on address and port.
            ' The index of the first match is returned, or -1 if there is none.
            If IpDistanteEndPoint.Equals(_ClientsConnectesRaceMonitor(Cpt).IpDistanteEndPoint) Then Return Cpt
        Next
        Return -1
    End Function
#End Region

End Class
