' Binds a UDP socket to a local endpoint and runs an asynchronous receive loop in which each
' completed receive arms the next one. Each accepted datagram is decoded with Encodage and
' appended to a text buffer kept for each sender endpoint in _ClientsConnexions. That buffer is
' trimmed from the front so it stays within TailleBufferTampon characters. The dictionary and the
' buffers are shared between the receive callback and caller threads and are guarded by
' _ObjetSync, while log lines and events are produced outside that lock. OuvrirConnexion must run
' before sends do anything, and FermerConnexion closes the socket and forgets every sender.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Syvivex.MyTrace

''' <summary>
''' Carries the sender endpoint of a datagram to DataReceived handlers, which can pass it to
''' ObtenirBufferClient to read that sender's accumulated text.
''' </summary>
Public Class IpEventArgs
    Inherits EventArgs
    Public IpDistanteEndPoint As IPEndPoint
    Public Sub New(ByVal IpDistanteEndPoint As IPEndPoint)
        Me.IpDistanteEndPoint = IpDistanteEndPoint
    End Sub
End Class

''' <summary>
''' Public pairing of a remote endpoint with a connection time.
''' </summary>
Public Class ClientConnecte
    Public IpDistanteEndPoint As IPEndPoint
    Public DateHeureConnexion As DateTime
    Public Sub New(ByVal IpDistanteEndPoint As IPEndPoint, ByVal DateHeureConnexion As DateTime)
        Me.IpDistanteEndPoint = IpDistanteEndPoint
        Me.DateHeureConnexion = DateHeureConnexion
    End Sub
    Public Sub New(ByVal IpDistanteEndPoint As IPEndPoint)
        Me.New(IpDistanteEndPoint, DateTime.Now)
    End Sub
End Class

Public Class ClientUdp

    Private _ClientUdp As UdpClient
    ''' <summary>
    ''' Holds one entry for each remote endpoint seen since opening. IPEndPoint equality compares
    ''' address and port, so one host sending from two source ports gets two entries.
    ''' </summary>
    Private _ClientsConnexions As New Dictionary(Of IPEndPoint, ClientConnexion)
    ''' <summary>
    ''' When set, datagrams from any other endpoint are discarded without creating an entry.
    ''' </summary>
    Private _IpDistanteEndPoint As IPEndPoint
    Private _IpLocaleEndPoint As IPEndPoint
    Private _Connecte As Boolean
    ''' <summary>
    ''' Maximum buffer length for each sender. It is compared with StringBuilder.Length, so it
    ''' counts decoded characters rather than bytes, and it is never below
    ''' TAILLE_MINIMUM_BUFFER_TAMPON.
    ''' </summary>
    Private _TailleBufferTampon As Integer
    Private _Encodage As Encoding
    Private _ObjetSync As New Object
    Private Const TAILLE_MINIMUM_BUFFER_TAMPON As Integer = 8 * 1024
    ''' <summary>
    ''' Raised once for each accepted datagram, on the thread running the receive callback, after
    ''' the text is already in the sender's buffer.
    ''' </summary>
    Public Event DataReceived(ByVal sender As Object, ByVal e As IpEventArgs)
    ''' <summary>
    ''' Raised when a first datagram adds a sender, and on every FermerClient and FermerConnexion
    ''' call.
    ''' </summary>
    Public Event ClientsChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public ReadOnly Property Connecte As Boolean
        Get
            Return _Connecte
        End Get
    End Property
    Public ReadOnly Property IpLocaleEndPoint As IPEndPoint
        Get
            Return _IpLocaleEndPoint
        End Get
    End Property
    ''' <summary>
    ''' Returns an empty string, and PortLocal returns 0, until an endpoint has been given to
    ''' OuvrirConnexion.
    ''' </summary>
    Public ReadOnly Property IpLocale As String
        Get
            If _IpLocaleEndPoint IsNot Nothing Then
                Return _IpLocaleEndPoint.Address.ToString
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property PortLocal As Integer
        Get
            If _IpLocaleEndPoint IsNot Nothing Then
                Return _IpLocaleEndPoint.Port
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property IpDistanteEndPoint As IPEndPoint
        Get
            Return _IpDistanteEndPoint
        End Get
    End Property
    Public ReadOnly Property IpDistante As String
        Get
            If _IpDistanteEndPoint IsNot Nothing Then
                Return _IpDistanteEndPoint.Address.ToString
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property PortDistant As Integer
        Get
            If _IpDistanteEndPoint IsNot Nothing Then
                Return _IpDistanteEndPoint.Port
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Used both to decode received datagrams and to encode sends. A change applies from the next
    ''' datagram or send, and the default is UTF-8.
    ''' </summary>
    Public Property Encodage As Encoding
        Get
            Return _Encodage
        End Get
        Set(ByVal value As Encoding)
            _Encodage = value
        End Set
    End Property
    Public Property TailleBufferTampon As Integer
        Get
            Return _TailleBufferTampon
        End Get
        Set(ByVal value As Integer)
            ' Values below the minimum are raised to it: 1000 becomes 8192, while 10000 is kept.
            ' Existing buffers are not resized; the new limit applies to each sender on its next
            ' datagram.
            If value >= TAILLE_MINIMUM_BUFFER_TAMPON Then
                _TailleBufferTampon = value
            Else
                _TailleBufferTampon = TAILLE_MINIMUM_BUFFER_TAMPON
            End If
        End Set
    End Property

#Region "Constructeur"
    Public Sub New()
        _Encodage = System.Text.Encoding.UTF8
        _TailleBufferTampon = TAILLE_MINIMUM_BUFFER_TAMPON
        _Connecte = False
        _IpDistanteEndPoint = Nothing
        _IpLocaleEndPoint = Nothing
    End Sub
#End Region

#Region "Connexion"
    ''' <summary>
    ''' State for one sender: the text accumulated so far, preallocated to the limit in force when
    ''' the sender's first datagram arrived, and the local time of that first datagram.
    ''' </summary>
    Private Class ClientConnexion
        Public StringBuffer As StringBuilder
        Public DateHeureConnexion As DateTime
        Public Sub New(ByVal TailleBufferTampon As Integer)
            StringBuffer = New StringBuilder(TailleBufferTampon)
            DateHeureConnexion = DateTime.Now
        End Sub
    End Class

    Public Sub OuvrirConnexion(ByVal PortLocal As Integer, Optional ByVal AdresseLocale As String = "", _
                               Optional ByVal AdresseDistante As String = "", Optional ByVal PortDistant As Integer = 0)
        Dim LocalIpEndPoint, DistantIpEndPoint As IPEndPoint
        If AdresseLocale = "" Then
            LocalIpEndPoint = New IPEndPoint(IPAddress.Any, PortLocal)
        Else
            LocalIpEndPoint = New IPEndPoint(IPAddress.Parse(AdresseLocale), PortLocal)
        End If
        If AdresseDistante = "" OrElse PortDistant = 0 Then
            DistantIpEndPoint = Nothing
        Else
            DistantIpEndPoint = New IPEndPoint(IPAddress.Parse(AdresseDistante), PortDistant)
        End If
        OuvrirConnexion(LocalIpEndPoint, DistantIpEndPoint)
    End Sub

    ''' <summary>
    ''' Closes the previous socket first, which empties the sender list and raises ClientsChanged.
    ''' If binding fails, for example because the port is in use, the exception is logged and
    ''' rethrown with Connecte left False, but the new endpoints are already stored.
    ''' </summary>
    Public Sub OuvrirConnexion(ByVal IpLocaleEndPoint As IPEndPoint, Optional ByVal IpDistanteEndPoint As IPEndPoint = Nothing)
        FermerConnexion()
        _IpLocaleEndPoint = IpLocaleEndPoint
        _IpDistanteEndPoint = IpDistanteEndPoint
        Try
            _ClientUdp = New UdpClient(_IpLocaleEndPoint)
            _Connecte = True
            LogInfo(TraceLevel.Info, "Démarré")
            ' Starts the receive loop. Later receives are armed by OnReceiveCallBack itself, so
            ' one receive is outstanding at a time.
            _ClientUdp.BeginReceive(AddressOf OnReceiveCallBack, Nothing)
        Catch ex As Exception
            TraceApp.Ecrire(ex)
            Throw
        End Try
    End Sub
#End Region

#Region "Reception données"
    ''' <summary>
    ''' EndReceive fills IpDistante with the datagram's sender. Accepted data is stored and the next
    ''' receive is armed under the lock; logging and events come afterwards, so handlers run without
    ''' _ObjetSync held.
    ''' </summary>
    Private Sub OnReceiveCallBack(ByVal ar As IAsyncResult)
        Try
            Dim IpDistante As New IPEndPoint(IPAddress.Any, 0)
            ' Once FermerConnexion has set the socket to Nothing, the callback does nothing and
            ' the loop ends.
            If _ClientUdp IsNot Nothing Then
                Dim Donnees() As Byte = _ClientUdp.EndReceive(ar, IpDistante)
                LogInfo(TraceLevel.Info, "Réception données client " & IpDistante.ToString & " (" & Donnees.Length & " Octets)")
                ' Without a filter every sender is accepted; with one, only an exact match on
                ' address and port.
                If _IpDistanteEndPoint Is Nothing OrElse _IpDistanteEndPoint.Equals(IpDistante) Then
                    Dim NouveauClient As Boolean
                    Dim ClientConnexion As ClientConnexion
                    Dim NombreClients As Integer
                    Dim TailleBuffer As Integer
                    SyncLock _ObjetSync
                        ClientConnexion = RechercherClient(IpDistante)
                        If ClientConnexion Is Nothing Then
                            _ClientsConnexions.Add(IpDistante, New ClientConnexion(_TailleBufferTampon))
                            ClientConnexion = RechercherClient(IpDistante)
                            NombreClients = _ClientsConnexions.Count
                            NouveauClient = True
                        End If
                        ClientConnexion.StringBuffer.Append(_Encodage.GetString(Donnees, 0, Donnees.Length))
                        TailleBuffer = ClientConnexion.StringBuffer.Length
                        ' Keeps only the newest characters. With a limit of 8192, a buffer at 8000
                        ' that gets 500 new characters reaches 8500, and its first 308 characters
                        ' are removed.
                        If TailleBuffer > _TailleBufferTampon Then
                            SupprimerBufferClient(ClientConnexion, 0, TailleBuffer - _TailleBufferTampon)
                        End If
                        ' Armed inside the lock so it cannot interleave with FermerConnexion
                        ' closing the socket and clearing its reference.
                        _ClientUdp.BeginReceive(AddressOf OnReceiveCallBack, Nothing)
                    End SyncLock
                    If NouveauClient Then
                        LogInfo(TraceLevel.Info, "Nombre de clients : " & NombreClients)
                    End If
                    ' TailleBuffer still holds the length before trimming, so this message reports
                    ' how long the buffer got, for example 8500.
                    If TailleBuffer > _TailleBufferTampon Then
                        LogInfo(TraceLevel.Info, "Capacité maximale buffer client " & IpDistante.ToString & " (" & TailleBuffer & " Octets)")
                    End If
                    ' For a sender's first datagram, ClientsChanged is raised before DataReceived.
                    If NouveauClient Then
                        RaiseEvent ClientsChanged(Me, New EventArgs)
                    End If
                    RaiseEvent DataReceived(Me, New IpEventArgs(IpDistante))
                Else
                    ' A filtered-out datagram is dropped and only the next receive is armed, with
                    ' the socket rechecked under the lock.
                    SyncLock _ObjetSync
                        If _ClientUdp IsNot Nothing Then
                            _ClientUdp.BeginReceive(AddressOf OnReceiveCallBack, Nothing)
                        End If
                    End SyncLock
                End If
            End If
        Catch ex As SocketException When ex.SocketErrorCode = SocketError.ConnectionReset
            ' A reset reported for an earlier send to a closed port leaves the socket usable, so
            ' the next receive is armed while the socket is still open.
            TraceApp.Ecrire(ex)
            SyncLock _ObjetSync
                If _ClientUdp IsNot Nothing Then _ClientUdp.BeginReceive(AddressOf OnReceiveCallBack, Nothing)
            End SyncLock
        Catch ex As Exception
            ' Any other exception, including one from EndReceive after the socket is closed, is
            ' only logged. No receive is armed on this path, so receiving stops here.
            TraceApp.Ecrire(ex)
        End Try
    End Sub
#End Region

#Region "Envoi données"
    ''' <summary>
    ''' The string overloads encode with Encodage, and the address overloads use IPAddress.Parse.
    ''' Both steps run outside the Try of the endpoint overload, so their exceptions reach the
    ''' caller.
    ''' </summary>
    Public Sub EnvoyerDonnees(ByVal Chaine As String, ByVal Adresse As String, ByVal Port As Integer)
        EnvoyerDonnees(_Encodage.GetBytes(Chaine), Adresse, Port)
    End Sub
    Public Sub EnvoyerDonnees(ByVal Chaine As String, ByVal IpClientEndPoint As IPEndPoint)
        EnvoyerDonnees(_Encodage.GetBytes(Chaine), IpClientEndPoint)
    End Sub
    Public Sub EnvoyerDonnees(ByVal Donnees() As Byte, ByVal Adresse As String, ByVal Port As Integer)
        EnvoyerDonnees(Donnees, New IPEndPoint(IPAddress.Parse(Adresse), Port))
    End Sub
    ''' <summary>
    ''' Starts an asynchronous send and returns at once; OnSendCallBack handles completion. While
    ''' not connected, nothing is sent and no error is raised, though the send is still logged.
    ''' </summary>
    Public Sub EnvoyerDonnees(ByVal Donnees() As Byte, ByVal IpClientEndPoint As IPEndPoint)
        Try
            LogInfo(TraceLevel.Info, "Envoi données client " & IpClientEndPoint.ToString & " (" & Donnees.Length & " Octets)")
            SyncLock _ObjetSync
                If _Connecte Then
                    _ClientUdp.BeginSend(Donnees, Donnees.Length, IpClientEndPoint, AddressOf OnSendCallBack, Nothing)
                End If
            End SyncLock
        Catch ex As Exception
            TraceApp.Ecrire(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Completes the send. The byte count is not used, and failures are only logged.
    ''' </summary>
    Private Sub OnSendCallBack(ByVal ar As IAsyncResult)
        Try
            _ClientUdp.EndSend(ar)
        Catch ex As Exception
            TraceApp.Ecrire(ex)
        End Try
    End Sub
#End Region

#Region "Gestion des clients connectés"
    ''' <summary>
    ''' Takes no lock itself, so each caller holds _ObjetSync. Returns Nothing for an unknown
    ''' endpoint.
    ''' </summary>
    Private Function RechercherClient(ByVal IpClientEndPoint As IPEndPoint) As ClientConnexion
        If _ClientsConnexions.ContainsKey(IpClientEndPoint) Then
            Return _ClientsConnexions.Item(IpClientEndPoint)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns a copied array, so callers can enumerate it while the receive callback adds senders.
    ''' </summary>
    Public Function ObtenirClientsConnectes() As IPEndPoint()
        SyncLock _ObjetSync
            Return _ClientsConnexions.Keys.ToArray
        End SyncLock
    End Function
#End Region

#Region "Gestion du buffer"
    ''' <summary>
    ''' Reading does not consume the text, which stays until it is removed. The result is empty both
    ''' for an unknown sender and for an empty buffer. To consume only what was read while more data
    ''' may arrive, remove that length afterwards: read 120 characters, then call
    ''' SupprimerBufferClient(ep, 0, 120).
    ''' </summary>
    Public Function ObtenirBufferClient(ByVal IpClientEndPoint As IPEndPoint) As String
        Dim Chaine As String = ""
        SyncLock _ObjetSync
            Dim Client As ClientConnexion = RechercherClient(IpClientEndPoint)
            If Client IsNot Nothing Then
                Chaine = Client.StringBuffer.ToString
            End If
        End SyncLock
        Return Chaine
    End Function

    ''' <summary>
    ''' Empties every buffer but keeps the senders in the list, so ClientsChanged is not raised.
    ''' </summary>
    Public Sub SupprimerBufferClients()
        SyncLock _ObjetSync
            For Each KvpClient As KeyValuePair(Of IPEndPoint, ClientConnexion) In _ClientsConnexions
                SupprimerBufferClient(KvpClient.Value)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unknown endpoints are ignored.
    ''' </summary>
    Public Sub SupprimerBufferClient(ByVal IpClientEndPoint As IPEndPoint, ByVal IndexDebut As Integer, ByVal Longueur As Integer)
        SyncLock _ObjetSync
            Dim Client As ClientConnexion = RechercherClient(IpClientEndPoint)
            If Client IsNot Nothing Then
                SupprimerBufferClient(Client, IndexDebut, Longueur)
            End If
        End SyncLock
    End Sub

    Public Sub SupprimerBufferClient(ByVal IpClientEndPoint As IPEndPoint)
        SyncLock _ObjetSync
            Dim Client As ClientConnexion = RechercherClient(IpClientEndPoint)
            If Client IsNot Nothing Then
                SupprimerBufferClient(Client)
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' A range that ends past the buffer clears the whole buffer instead. With a length of 10, (5,
    ''' 3) removes characters 5 to 7, but (5, 10) empties the buffer. Negative arguments still reach
    ''' StringBuilder.Remove, which throws.
    ''' </summary>
    Private Sub SupprimerBufferClient(ByVal Client As ClientConnexion, ByVal IndexDebut As Integer, ByVal Longueur As Integer)
        If (IndexDebut + Longueur) <= Client.StringBuffer.Length Then
            Client.StringBuffer.Remove(IndexDebut, Longueur)
        Else
            SupprimerBufferClient(Client)
        End If
    End Sub

    Private Sub SupprimerBufferClient(ByVal Client As ClientConnexion)
        Client.StringBuffer.Remove(0, Client.StringBuffer.Length)
    End Sub
#End Region

#Region "Fermeture"
    ''' <summary>
    ''' Removes the sender and its buffer. ClientsChanged is raised even when the endpoint was
    ''' unknown, and a later datagram from that endpoint adds it back as a new sender.
    ''' </summary>
    Public Sub FermerClient(ByVal IpClientEndPoint As IPEndPoint)
        LogInfo(TraceLevel.Info, "Déconnexion client " & IpClientEndPoint.ToString)
        SyncLock _ObjetSync
            Dim Client As ClientConnexion = RechercherClient(IpClientEndPoint)
            If Client IsNot Nothing Then
                SupprimerBufferClient(Client)
                _ClientsConnexions.Remove(IpClientEndPoint)
            End If
        End SyncLock
        RaiseEvent ClientsChanged(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Also runs when nothing is open: it still resets state and raises ClientsChanged. Closing
    ''' ends the pending receive, whose callback then either finds no socket or logs the resulting
    ''' exception.
    ''' </summary>
    Public Sub FermerConnexion()
        Try
            LogInfo(TraceLevel.Info, "Arrêté")
            SyncLock _ObjetSync
                If _ClientUdp IsNot Nothing Then
                    _ClientUdp.Close()
                    _ClientUdp = Nothing
                End If
                _Connecte = False
                SupprimerBufferClients()
                _ClientsConnexions.Clear()
            End SyncLock
            RaiseEvent ClientsChanged(Me, New EventArgs)
        Catch ex As Exception
            TraceApp.Ecrire(ex)
            Throw
        End Try
    End Sub
#End Region

#Region "Utilitaires"
    ''' <summary>
    ''' Prefixes each message with the local endpoint, or with ? before an endpoint has been set.
    ''' </summary>
    Private Sub LogInfo(ByVal TypeMessage As TraceLevel, ByVal Texte As String)
        If Not (IpLocaleEndPoint Is Nothing) Then
            TraceApp.Ecrire(TypeMessage, "Client UDP (" & IpLocaleEndPoint.ToString & ") : " & Texte)
        Else
            TraceApp.Ecrire(TypeMessage, "Client UDP (?) : " & Texte)
        End If
    End Sub
#End Region

End Class
