' Listens on one local endpoint and keeps a dictionary of connected clients keyed by their remote
' endpoint, all guarded by a single lock object. Demarrer creates the listener, and
' AccepterNouvelleConnexion keeps at most one asynchronous accept pending. It stops the listener
' when the client count reaches the cap and restarts it when a client leaves or the cap rises.
' Each accepted client gets a chain of asynchronous reads whose decoded text is appended to its
' own StringBuilder, trimmed from the front past TailleBufferTampon characters, and announced
' through DataReceived; callers then fetch or remove that text by endpoint. Sends go out with
' BeginWrite, and a read or write failure or a zero-byte read closes the client through
' FermerClient, which raises ClientDisconnect once per registered client. Arreter closes every
' client and the listener and resets the state so Demarrer can run again.
Imports Syvivex.MyTrace
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class ServeurTcp

    Private _ServeurTcp As TcpListener = Nothing
    ''' <summary>
    ''' Keyed by the remote endpoint reported by the accepted socket; IPEndPoint compares by address
    ''' and port, so lookups work with any equal endpoint instance, not only the one passed to
    ''' events.
    ''' </summary>
    Private _ClientsConnexions As New Dictionary(Of IPEndPoint, ClientConnexion)
    Private _Encodage As Encoding = Encoding.UTF8
    ''' <summary>
    ''' Read chunk size in bytes; each read allocates a fresh buffer of this size, so a change
    ''' applies from the next posted read on.
    ''' </summary>
    Private _TailleBufferTcp As Integer = TAILLE_MINIMUM_BUFFER_TCP
    ''' <summary>
    ''' Cap on each client's accumulated text, counted in characters of its StringBuilder, and also
    ''' that builder's initial capacity.
    ''' </summary>
    Private _TailleBufferTampon As Integer = TAILLE_MINIMUM_BUFFER_TAMPON

    ''' <summary>
    ''' Guards the listener reference, the dictionary, the state flags and every client's
    ''' StringBuilder; the public members that touch them lock it, and private helpers such as
    ''' RechercherClient expect the caller to hold it already.
    ''' </summary>
    Private _ObjetSync As New Object

    ''' <summary>
    ''' Compared with the dictionary count each time AccepterNouvelleConnexion runs.
    ''' </summary>
    Private _NombreClientsMaximum As Integer = 50

    Private Const TAILLE_MINIMUM_BUFFER_TCP As Integer = 1024
    Private Const TAILLE_MINIMUM_BUFFER_TAMPON As Integer = 8192

    '*****************************************************************************
    '**** Pour limiter le nombre de Client avec accept connexion plus actif   ****
    '**** On ferme l'accept dès qu'on dépasse le nombre de Clients et on le  ****
    '**** relance dès qu'on descend sous la limite autorisée                 ****
    '*****************************************************************************
    Private _Demarre As Boolean
    ''' <summary>
    ''' _EnEcoute says whether Start has been called since the last Stop, and
    ''' _AccepterConnexionEnCours whether a BeginAcceptTcpClient is outstanding; together they keep
    ''' AccepterNouvelleConnexion, which runs from several places, from calling Start twice or
    ''' stacking accepts.
    ''' </summary>
    Private _EnEcoute As Boolean
    Private _AccepterConnexionEnCours As Boolean

    '*************
    '**** Evenements
    '******************
    Public Event DataReceived(sender As Object, e As IpEventArgs)
    ''' <summary>
    ''' Events carry only the client endpoint; received text is read with ObtenirBufferClient. They
    ''' are raised outside the lock from asynchronous callbacks, so handlers run on pool threads and
    ''' may call back into the server.
    ''' </summary>
    Public Event ClientConnect(sender As Object, e As IpEventArgs)
    Public Event ClientDisconnect(sender As Object, e As IpEventArgs)

    '*********************
    '**** Gestion de IpLocale
    '*******************************
    Public ReadOnly Property Demarre As Boolean
        Get
            Return _Demarre
        End Get
    End Property

    Public ReadOnly Property IpLocaleEndPoint As IPEndPoint
        Get
            If _ServeurTcp IsNot Nothing Then
                ' Before Start this is the endpoint given to the constructor; once listening it is
                ' the socket's bound endpoint.
                Return _ServeurTcp.LocalEndpoint
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property IpLocale As String
        Get
            If IpLocaleEndPoint IsNot Nothing Then
                Return Me.IpLocaleEndPoint.Address.ToString
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property PortLocal As Integer
        Get
            If IpLocaleEndPoint IsNot Nothing Then
                Return Me.IpLocaleEndPoint.Port
            End If
            Return 0
        End Get
    End Property

    '********************************
    '*** Gerer la façon d'afficher
    '**********************************
    Public Property Encodage As Encoding
        Get
            Return _Encodage
        End Get
        Set(Value As Encoding)
            _Encodage = Value
        End Set
    End Property

    '******************************************************
    '*** Gerer la taille de la buffer memoire generale
    '*** Une sorte de mémoire temporaire
    '*** Pouur être sur de ne pas perdre de données
    '***   - L'index de debut peut ne plus être utilisée
    '***     car supprimé au curs de la lecture , ou déjà lu
    '***   - pour gerer les ajouts excessive de données
    '*************************************************** *
    Public Property TailleBufferTcp As Integer
        Get
            Return _TailleBufferTcp
        End Get
        Set(Value As Integer)
            If Value >= TAILLE_MINIMUM_BUFFER_TCP Then
                _TailleBufferTcp = Value
            Else
                _TailleBufferTcp = TAILLE_MINIMUM_BUFFER_TCP
            End If
        End Set
    End Property

    '**********************************************************************
    '*** Gerer la taille de la buffer memoire tamepe partagét par tous les Clients
    '*** Comment supprimer le debut pour ne pas surcharger la memoire
    '*** Pouur être sur de ne pas perdre de données on utilise le TailleBufferTcp Générale
    '*** Dans la fonction de lecture des données
    '**********************************************************************
    Public Property TailleBufferTampon As Integer
        Get
            Return _TailleBufferTampon
        End Get
        Set(Value As Integer)
            If Value >= TAILLE_MINIMUM_BUFFER_TAMPON Then
                _TailleBufferTampon = Value
            Else
                _TailleBufferTampon = TAILLE_MINIMUM_BUFFER_TAMPON
            End If
        End Set
    End Property

    Public Property NombreClientsMaximum As Integer
        Get
            Return _NombreClientsMaximum
        End Get
        Set(Value As Integer)
            ' Raising the cap re-evaluates at once, so a listener stopped at the old limit
            ' restarts; values under 1 are stored as 1 without that call.
            If Value >= 1 Then
                _NombreClientsMaximum = Value
                AccepterNouvelleConnexion()
            Else
                _NombreClientsMaximum = 1
            End If
        End Set
    End Property

    Public Property NoDelay As Boolean
        Get
            ' Reads and writes the option on the listener socket; with no listener the getter
            ' gives False and the setter does nothing.
            Return _ServeurTcp IsNot Nothing AndAlso _ServeurTcp.Server.NoDelay
        End Get
        Set(Value As Boolean)
            If _ServeurTcp IsNot Nothing Then _ServeurTcp.Server.NoDelay = Value
        End Set
    End Property

    '***************
    '**** Trace ******
    '***************
    Private Sub LogInfo(TypeMessage As System.Diagnostics.TraceLevel, Texte As String)
        ' Every log line is prefixed with the listening endpoint, or "?" once Arreter has cleared
        ' the listener.
        If IpLocaleEndPoint IsNot Nothing Then
            Syvivex.MyTrace.TraceApp.Ecrire(TypeMessage, "Serveur TCP (" & Me.IpLocaleEndPoint.ToString & ") : " & Texte)
        Else
            Syvivex.MyTrace.TraceApp.Ecrire(TypeMessage, "Serveur TCP (?) : " & Texte)
        End If
    End Sub

    ' ******************************
    '**** Demarrage du serveur
    '*******
    Public Sub Demarrer(PortLocal As Integer, Optional AdresseLocale As String = "")
        Dim IpLocaleEndPoint As IPEndPoint

        ' An empty address binds to all local interfaces; otherwise IPAddress.Parse must accept
        ' the text, and its exception is thrown here, before the other overload's Try.
        If AdresseLocale = "" Then
            IpLocaleEndPoint = New IPEndPoint(IPAddress.Any, PortLocal)
        Else
            IpLocaleEndPoint = New IPEndPoint(IPAddress.Parse(AdresseLocale), PortLocal)
        End If
        Demarrer(IpLocaleEndPoint)
    End Sub
    Public Sub Demarrer(IpLocaleEndPoint As IPEndPoint)
        Try
            ' Calling again with the same endpoint does nothing and keeps existing clients; a
            ' different endpoint first goes through Arreter, which closes every current client.
            If _ServeurTcp Is Nothing OrElse Not _ServeurTcp.LocalEndpoint.Equals(IpLocaleEndPoint) Then
                Arreter() ' On s'arrete si on bouge d'ip
                SyncLock _ObjetSync
                    ' The listener is only created here; Start and the first accept happen in
                    ' AccepterNouvelleConnexion.
                    _ServeurTcp = New TcpListener(IpLocaleEndPoint)
                    _Demarre = True
                End SyncLock

                ' ******************
                '*** Ok demarrrage, on accepte les nouvelles connexion
                '*************
                LogInfo(TraceLevel.Info, "Démarré")
                AccepterNouvelleConnexion()
            End If
        Catch ex As Exception
            ' On any failure the partly built state is torn down and the exception is rethrown to
            ' the caller.
            Syvivex.MyTrace.TraceApp.Ecrire(ex)
            Arreter()
            Throw
        End Try
    End Sub

    ' ******************************
    '**** AccepterNouvelleConnexion
    Private Sub AccepterNouvelleConnexion()
        ' Called after start, after every accept, after every client close and when the cap
        ' changes, so it always works from the current count. Example with the default cap of 50:
        ' with 49 clients an accept is posted; when the 50th arrives the count equals the cap and
        ' the listener is stopped; when one closes the count drops to 49 and Start plus a new
        ' accept follow.
        SyncLock _ObjetSync

            ' **************************************************************
            '*** Si on ne depasse pas le nombre maximum de connexion
            '*** on accepte les nouvelles connexion
            '*** Sinon on peut l'arrèter ou y aura surement accept liées au buffer réseau
            '***************************
            If _ServeurTcp IsNot Nothing Then
                If _ClientsConnexions.Count < _NombreClientsMaximum Then
                    If Not _EnEcoute Then
                        _ServeurTcp.Start()
                        _EnEcoute = True
                    End If
                    If Not _AccepterConnexionEnCours Then
                        _AccepterConnexionEnCours = True
                        ' The callback receives the listener as its state and compares it with the
                        ' field under the same lock.
                        _ServeurTcp.BeginAcceptTcpClient(New AsyncCallback(AddressOf OnAcceptCallBack), _ServeurTcp)
                    End If
                Else
                    ' Arret pour limite consommation CPU , même si l'aceept concerne des buffers systémes 
                    ' Si aucun socket a déjà accepter.
                    If _EnEcoute Then
                        ' While stopped, incoming connections are not queued on this listener; if
                        ' the cap is lowered while an accept is pending, that accept ends in
                        ' OnAcceptCallBack's Catch.
                        _ServeurTcp.Stop()
                        _EnEcoute = False
                    End If
                End If
            End If
        End SyncLock
    End Sub

    ' ******************************
    '**** Nouvelle connexion client
    '*******
    Private Sub OnAcceptCallBack(ar As IAsyncResult)
        Dim ClientIpEndPoint As IPEndPoint = Nothing
        Dim ClientConnexion As ClientConnexion = Nothing
        Try
            Dim ClientTcp As TcpClient
            Dim AsyncOperation As AsyncOperation

            Dim NombreClientConnectes As Integer

            SyncLock _ObjetSync

                ' *************************************************************************
                '*** On peut accepter de futur connexions suivant la config et le nombre dej à connectés
                '*************************
                ' An accept posted on a listener that Demarrer has since replaced leaves the new
                ' listener and its pending accept alone.
                If ar.AsyncState Is _ServeurTcp Then _AccepterConnexionEnCours = False

                ' After Arreter the field is Nothing, so nothing is ended or stored and no event
                ' is raised; the Finally still runs, but AccepterNouvelleConnexion does nothing
                ' without a listener.
                If _ServeurTcp IsNot Nothing AndAlso ar.AsyncState Is _ServeurTcp Then
                    '******************************************************************************
                    '*** En get async callback la connection est forcement etablie, pas de blocage
                    '******************************************
                    ClientTcp = _ServeurTcp.EndAcceptTcpClient(ar)

                    ' The StringBuilder starts with a capacity of TailleBufferTampon characters.
                    ClientConnexion = New ClientConnexion(ClientTcp, _TailleBufferTampon, _Encodage)
                    ClientIpEndPoint = ClientTcp.Client.RemoteEndPoint

                    '*****************************************************************
                    '*** On voudrais être surde le nouveau client pas si rapide (peut etre que la memoire d'une) une socket peut servir à plusieurs)
                    '*******************
                    If Not _ClientsConnexions.ContainsKey(ClientIpEndPoint) Then
                        _ClientsConnexions.Add(ClientIpEndPoint, ClientConnexion)
                    End If
                    NombreClientConnectes = _ClientsConnexions.Count
                End If
            End SyncLock

            ' **************************
            '*** On verifie qu'on est toujours demarré
            '*************************************
            If ClientConnexion IsNot Nothing Then


                '*********************************
                '*** Evenement Connexion Client
                '***********************
                LogInfo(TraceLevel.Info, "Connexion client " & ClientIpEndPoint.ToString & ", Nombre de clients : " & NombreClientConnectes)

                '********************************
                '**** Ok , ClientConnexión
                '**** -> Mise à jour liste des clients
                '**** -> Acceptation de nouvelles connexions lié à la config
                '**** -> On passe maintenant à la lecture des données des clients connues
                '**** -> OK, La connection est etablie, pas besoin de blocage avec le async callback
                '***********************************************************************
                RaiseEvent ClientConnect(Me, New IpEventArgs(ClientIpEndPoint))

                '****************************
                '*** On prépare l'opération pour le client
                '**************************
                AsyncOperation = New AsyncOperation(ClientConnexion.Stream, ClientIpEndPoint, _TailleBufferTcp)

                '******************************
                '*** On attend sur de nouvelles données
                '*****************************
                AsyncOperation.Stream.BeginRead(AsyncOperation.Buffer, 0, AsyncOperation.Buffer.Length, New AsyncCallback(AddressOf OnReadCallBack), AsyncOperation)

            End If
        Catch ex As Exception
            ' Accept failures are logged as warnings and not rethrown; the Finally keeps accepting
            ' if the count allows. A client already registered is closed, so it frees its place.
            Syvivex.MyTrace.TraceApp.Ecrire(TraceLevel.Warning, ex)
            If ClientConnexion IsNot Nothing Then FermerClient(ClientIpEndPoint)
        Finally
            '**************************************
            '*** On attend de nouvelles connexions clients
            '*****************************************
            AccepterNouvelleConnexion()
        End Try
    End Sub

    ' ******************************
    '**** Réception données client
    '****   - On peut lire les données
    '****   - On stokcke les données
    '****     avec la ttaille du buffer TCP
    '*******
    Private Sub OnReadCallBack(ar As IAsyncResult)
        ' Each read carries its own AsyncOperation holding the stream, the client endpoint and the
        ' byte buffer it filled.
        Dim AsyncOperation As AsyncOperation = ar.AsyncState
        Dim ClientConnexion As ClientConnexion
        Dim AsyncClientIpEndPoint As IPEndPoint = AsyncOperation.IpClientEndPoint
        Dim OctetsLus As Integer
        Dim OnError As Boolean = False
        Dim TailleBufferClient As Integer

        Try
            ' A stream already closed by FermerClient or Arreter reports CanRead False; the read
            ' is then treated as ended without calling EndRead.
            If AsyncOperation.Stream.CanRead Then
                ' La connexion est etablie, donc on peut lire sans blocage ajouter parralelisma
                OctetsLus = AsyncOperation.Stream.EndRead(ar)
                LogInfo(TraceLevel.Verbose, "Réception données client " & AsyncClientIpEndPoint.ToString & " (" & OctetsLus & " Octets)")

                '************************
                '***  Exploitation donnée recu
                '*************************
                If OctetsLus > 0 Then
                    SyncLock _ObjetSync
                        ' The client may have been removed since the read was posted; then nothing
                        ' is stored and the read chain stops here.
                        ClientConnexion = RechercherClient(AsyncClientIpEndPoint)
                        If ClientConnexion IsNot Nothing Then

                            '*************************************************
                            '*** On Stocke à la suite sauf dépassement de la udata buffer dynamique
                            '*************************************
                            ' The client's decoder keeps the start of a character split between
                            ' two reads until its end arrives.
                            Dim Caracteres(Encodage.GetMaxCharCount(OctetsLus)) As Char
                            ClientConnexion.StringBuffer.Append(Caracteres, 0, ClientConnexion.Decodeur.GetChars(AsyncOperation.Buffer, 0, OctetsLus, Caracteres, 0))
                            TailleBufferClient = ClientConnexion.StringBuffer.Length
                            ' Trimming removes the oldest characters so the newest text is kept.
                            ' Example with TailleBufferTampon 8192: 8000 characters held plus 500
                            ' new gives 8500, so the first 308 are removed and 8192 remain.
                            If TailleBufferClient > _TailleBufferTampon Then
                                '*************************************************************
                                '*** Si le data buffer cllientdepasse la capacité max sans vidage
                                '*********************************************
                                SupprimerBufferClient(ClientConnexion, 0, TailleBufferClient - _TailleBufferTampon)
                            End If
                        End If
                    End SyncLock


                    '**************************************
                    '*** Dépassement capacité buffer client
                    '**************************************
                    If TailleBufferClient > _TailleBufferTampon Then
                        ' TailleBufferClient still holds the length before trimming, so this logs
                        ' whenever a trim just happened; it stays 0 when the client was not found.
                        LogInfo(TraceLevel.Verbose, "Capacité maximale buffer client " & AsyncClientIpEndPoint.ToString & " (" & TailleBufferClient & " Octets)")
                    End If


                    '*** Evenement client
                    If ClientConnexion IsNot Nothing Then
                        ' Raised before the next read is posted, so reads for one client never
                        ' overlap and handlers see its buffer with no append from that client
                        ' under way.
                        RaiseEvent DataReceived(Me, New IpEventArgs(AsyncClientIpEndPoint))


                        '******************************
                        '*** On attend sur de nouvelles données
                        '*****************************
                        AsyncOperation = New AsyncOperation(ClientConnexion.Stream, AsyncClientIpEndPoint, _TailleBufferTcp)
                        ' A new buffer per read, sized from the current TailleBufferTcp.
                        AsyncOperation.Stream.BeginRead(AsyncOperation.Buffer, 0, AsyncOperation.Buffer.Length, New AsyncCallback(AddressOf OnReadCallBack), AsyncOperation)
                    End If
                Else
                    OnError = True ' On s'arrete si on n'a rien lu
                End If
            Else
                OnError = True ' On s'arrete si impssoble de lire
            End If
        Catch ex As Exception
            OnError = True
            Syvivex.MyTrace.TraceApp.Ecrire(TraceLevel.Warning, ex)
        Finally
            If OnError Then
                ' FermerClient does nothing for an endpoint already removed, so failures in
                ' several callbacks close the client, and raise ClientDisconnect, only once.
                FermerClient(AsyncClientIpEndPoint)
            End If
        End Try
    End Sub

    ' ******************************
    '**** EnvoyerDonnees
    '**** On tente simplement un write sur la stream envoyé
    '**** Mais il y a blocage tant que l'écriture ne soit pas termerminée
    '***  En asynchrone pour eviter de bloquer le process
    '*******
    Public Sub EnvoyerDonnees(Chaine As String, IpClientEndPoint As IPEndPoint)
        ' Text is turned into bytes with the current Encodage before being sent.
        EnvoyerDonnees(_Encodage.GetBytes(Chaine), IpClientEndPoint)
    End Sub
    Public Sub EnvoyerDonnees(Octets As Byte(), IpClientEndPoint As IPEndPoint)
        Try
            Dim ClientConnexion As ClientConnexion
            Dim AsyncOperation As AsyncOperation

            ' Logged before any check; a Nothing endpoint fails here and ends in the Catch.
            LogInfo(TraceLevel.Verbose, "Envoi données client " & IpClientEndPoint.ToString & " (" & Octets.Length & " Octets)")

            SyncLock _ObjetSync
                '*** Traiter ecriture TCP sans blocage par l'asynchorne mesure de sécurité
                '*** Comme on utilise begin write pour eviter de bloquer en cas de grosse data a écrire
                If _Demarre Then
                    ClientConnexion = RechercherClient(IpClientEndPoint)
                    If ClientConnexion IsNot Nothing Then
                        ' The bytes are copied into the operation, so the caller may reuse its
                        ' array once this method returns.
                        AsyncOperation = New AsyncOperation(ClientConnexion.Stream, IpClientEndPoint, Octets)
                        ' BeginWrite returns without waiting for the transfer; completion and
                        ' errors surface in OnWriteCallBack.
                        AsyncOperation.Stream.BeginWrite(AsyncOperation.Buffer, 0, AsyncOperation.Buffer.Length, New AsyncCallback(AddressOf OnWriteCallBack), AsyncOperation)
                    End If
                End If
            End SyncLock

        Catch ex As Exception
            Syvivex.MyTrace.TraceApp.Ecrire(TraceLevel.Warning, ex)
        End Try

    End Sub

    Private Sub OnWriteCallBack(ar As IAsyncResult)
        Dim AsyncOperation As AsyncOperation = ar.AsyncState
        Dim AsyncClientIpEndPoint As IPEndPoint = AsyncOperation.IpClientEndPoint
        Dim OnError As Boolean = False

        Try
            ' A stream closed since the write began reports CanWrite False; that counts as a
            ' failure and closes the client.
            If AsyncOperation.Stream.CanWrite Then 'Déjà fait callback ?

                '*********************************
                '*** L'envoi est assuré et terminé individuellement
                '*** Mais on nes ait pas si tout les octets ont été lu
                '********************************    
                AsyncOperation.Stream.EndWrite(ar)
            Else
                OnError = True
            End If
        Catch ex As Exception
            OnError = True
            Syvivex.MyTrace.TraceApp.Ecrire(TraceLevel.Warning, ex)
        Finally
            If OnError Then
                FermerClient(AsyncClientIpEndPoint)
            End If
        End Try
    End Sub

    '*******************************
    '*** Rechercher un client
    '********
    Private Function RechercherClient(IpClientEndPoint As IPEndPoint) As ClientConnexion
        ' The caller must hold _ObjetSync; an unknown endpoint gives Nothing rather than an
        ' exception.
        If _ClientsConnexions.ContainsKey(IpClientEndPoint) Then
            Return _ClientsConnexions.Item(IpClientEndPoint)
        End If
        Return Nothing
    End Function

    Public Function ObtenirClientsConnectes() As IPEndPoint()
        SyncLock _ObjetSync
            ' The array is a snapshot; clients may connect or disconnect right after it is taken.
            Return _ClientsConnexions.Keys.ToArray
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns a copy of the accumulated text, or an empty string for an unknown client; the text
    ''' stays in place until removed with SupprimerBufferClient, by trimming, or when the client
    ''' closes.
    ''' </summary>
    Public Function ObtenirBufferClient(IpClientEndPoint As IPEndPoint) As String
        Dim ClientConnexion As ClientConnexion
        Dim BufferClient As String = ""
        SyncLock _ObjetSync
            ClientConnexion = RechercherClient(IpClientEndPoint)

            If ClientConnexion IsNot Nothing Then
                BufferClient = ClientConnexion.StringBuffer.ToString
            End If
        End SyncLock

        Return BufferClient
    End Function

    ''' <summary>
    ''' Removes part of a client's text, usually the processed prefix from index 0 with the length
    ''' consumed; an unknown endpoint is ignored.
    ''' </summary>
    Public Sub SupprimerBufferClient(IpClientEndPoint As IPEndPoint, IndexDebut As Integer, Longueur As Integer)
        Dim ClientConnexion As ClientConnexion
        SyncLock _ObjetSync
            ClientConnexion = RechercherClient(IpClientEndPoint)

            If ClientConnexion IsNot Nothing Then
                SupprimerBufferClient(ClientConnexion, IndexDebut, Longueur)
            End If
        End SyncLock
    End Sub
    Public Sub SupprimerBufferClient(IpClientEndPoint As IPEndPoint)
        Dim ClientConnexion As ClientConnexion
        SyncLock _ObjetSync
            ClientConnexion = RechercherClient(IpClientEndPoint)

            If ClientConnexion IsNot Nothing Then
                SupprimerBufferClient(ClientConnexion)
            End If
        End SyncLock
    End Sub

    Private Sub SupprimerBufferClient(Client As ClientConnexion, IndexDebut As Integer, Longueur As Integer)
        ' A range running past the end clears the whole buffer instead of failing. Example: with
        ' 10 characters, IndexDebut 4 and Longueur 8 reach 12, which exceeds 10, so all 10 are
        ' removed; IndexDebut 0 and Longueur 6 removes only the first 6.
        If IndexDebut + Longueur <= Client.StringBuffer.Length Then
            Client.StringBuffer.Remove(IndexDebut, Longueur)
        Else
            SupprimerBufferClient(Client)
        End If
    End Sub

    Private Sub SupprimerBufferClient(Client As ClientConnexion)
        Client.StringBuffer.Remove(0, Client.StringBuffer.Length)
    End Sub

    ' ******************************
    '**** Deconnexion client
    '*******
    Public Sub FermerClient(IpClientEndPoint As IPEndPoint)
        ' Called by users and by the read and write callbacks on failure; lookup and removal under
        ' the lock make repeated calls harmless.
        Dim ClientConnexion As ClientConnexion = Nothing
        SyncLock _ObjetSync
            ClientConnexion = RechercherClient(IpClientEndPoint)

            ' *********************************
            '*** Si client connexion existe on le ferme
            '***********************************
            If ClientConnexion IsNot Nothing Then
                ' Any callback still pending for this client later finds no entry here and does
                ' not close it again.
                ClientConnexion.FermerConnexion()
                _ClientsConnexions.Remove(IpClientEndPoint)
            End If
            ' **************************************************************
            '*** ON écoute le process accepte via AcceptNouvellConnexion dans la limite connue
            '*** On le relance toujours car si nécéssaire on accepte en asynchrone
            '****************************
            AccepterNouvelleConnexion()
        End SyncLock

        '***************************************************
        '*** Si le client existait, c'est la deconnexion réelle
        '*** On declenche une deconnexion de trace et une deconnexion rééle
        '***********************************************************
        If ClientConnexion IsNot Nothing Then
            LogInfo(TraceLevel.Info, "Déconnexion client " & IpClientEndPoint.ToString)

            ' ******************************************************************
            '*** On notifie l'utilisateur d'une deconnexion d'un client
            '*********************************
            RaiseEvent ClientDisconnect(Me, New IpEventArgs(IpClientEndPoint))
        End If
    End Sub

    ' ******************************
    '**** Arreter le serveur tcp
    '*******
    Public Sub Arreter()
        Try
            Dim IpClientEndPointCurrent As KeyValuePair(Of IPEndPoint, ClientConnexion)

            ' Logged first, while the listener and its endpoint still exist for the prefix.
            LogInfo(TraceLevel.Info, "Arrêté")

            SyncLock _ObjetSync

                '***************************************
                '*** On stoppe les connexions clients
                '***************************************************
                For Each IpClientEndPointCurrent In _ClientsConnexions
                    ' Clients are closed without raising ClientDisconnect; their pending reads
                    ' then end in FermerClient, which finds an empty dictionary.
                    IpClientEndPointCurrent.Value.FermerConnexion()
                Next
                _ClientsConnexions.Clear()

                If _ServeurTcp IsNot Nothing Then
                    _ServeurTcp.Stop()
                    _ServeurTcp = Nothing
                End If
                ' Resetting the flags lets the next Demarrer call Start and post a fresh accept.
                _Demarre = False
                _EnEcoute = False
                _AccepterConnexionEnCours = False
            End SyncLock
        Catch ex As Exception
            ' Errors are logged and rethrown to the caller.
            Syvivex.MyTrace.TraceApp.Ecrire(ex)
            Throw
        End Try
    End Sub

    '****************************
    '*** Classes privées utilitaires
    '***********************************

    '**************
    '**** Une classe privé pour chaque connexion client
    '*** Avec son stream, sa connection et le temps à laquelle il s'est du s'etablir la connection
    '****************
    Private Class ClientConnexion
        ''' <summary>
        ''' One per accepted client: its TcpClient, the single stream used for all its reads and
        ''' writes, the connection time, and the received text.
        ''' </summary>
        Public ClientTcp As TcpClient
        Public Stream As NetworkStream
        Public DateHeureConnexion As DateTime = DateTime.Now
        Public StringBuffer As StringBuilder
        Public Decodeur As Decoder

        Public Sub New(ClientTcp As TcpClient, TailleBuffer As Integer, Encodage As Encoding)
            StringBuffer = New StringBuilder(TailleBuffer)
            Decodeur = Encodage.GetDecoder
            Me.ClientTcp = ClientTcp
            Stream = Me.ClientTcp.GetStream
        End Sub

        ''' <summary>
        ''' Drops the stored text, then closes the stream before the TcpClient, skipping either one
        ''' that is Nothing.
        ''' </summary>
        Public Sub FermerConnexion()
            StringBuffer.Remove(0, StringBuffer.Length)

            If Stream IsNot Nothing Then
                Stream.Close()
            End If
            If ClientTcp IsNot Nothing Then
                ClientTcp.Close()
            End If
        End Sub
    End Class

    '*****************************************************
    '*** Declaré une classes pour contenir un état de la stream, et le buffer associé
    '*******************************************************************************
    Private Class AsyncOperation
        ''' <summary>
        ''' State of one asynchronous read or write, passed as the AsyncState object and read back
        ''' in the callback.
        ''' </summary>
        Public Stream As NetworkStream
        Public IpClientEndPoint As IPEndPoint
        Public Buffer As Byte()

        '*** Pour les readcallback qui doit laisser le buffer trós grand
        Public Sub New(Stream As NetworkStream, IpClientEndPoint As IPEndPoint, TailleBuffer As Integer)
            Me.Stream = Stream
            Me.IpClientEndPoint = IpClientEndPoint
            ' ReDim takes the upper bound, so a size of 1024 gives indices 0 to 1023.
            ReDim Buffer(TailleBuffer - 1)
        End Sub

        '*** Pour les write callback ou le buffer peut être géré pour chaque donnée à envoyer
        Public Sub New(Stream As NetworkStream, IpClientEndPoint As IPEndPoint, Buffer As Byte())
            Me.Stream = Stream
            Me.IpClientEndPoint = IpClientEndPoint
            ' Copies the caller's bytes, so later changes to the original array cannot alter data
            ' still being written.
            ReDim Me.Buffer(Buffer.Length - 1)
            Array.Copy(Buffer, Me.Buffer, Buffer.Length)
        End Sub
    End Class

End Class
