' Opens one TCP connection to a remote endpoint, from a chosen local port or any, and runs a chain
' of asynchronous reads in which each completed read arms the next one. Received bytes are decoded
' as UTF-8 and appended to a single StringBuilder, trimmed from the front past
' TAILLE_BUFFER_TAMPON characters, and announced through DataReceived; callers read the text with
' ObtenirBuffer and remove what they processed with SupprimerBuffer. The socket, the state flag and
' the buffer are guarded by _ObjetSync, while log lines and events are produced outside that lock.
' ConnectionChanged is raised only when Connecte really changes: after a successful
' OuvrirConnexion, after a drop seen by a read or a write, and by FermerConnexion on an open
' connection. Reopening closes the previous socket without raising it, and a refused connection
' raises nothing and throws to the caller, so a handler that reopens from ConnectionChanged makes
' one attempt for each event and never recurses.
Imports Syvivex.MyTrace
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class ClientTcp

    Private _ClientTcp As TcpClient
    ''' <summary>
    ''' The stream of the current connection. Each read and write carries the stream it was started
    ''' on, so a callback of a socket already replaced compares it with this one and does nothing.
    ''' </summary>
    Private _Stream As NetworkStream
    Private _IpDistanteEndPoint As IPEndPoint
    Private _Connecte As Boolean
    Private _StringBuffer As New StringBuilder(TAILLE_BUFFER_TAMPON)
    Private _Encodage As Encoding = Encoding.UTF8
    ''' <summary>
    ''' Keeps the start of a character split between two reads until its end arrives.
    ''' </summary>
    Private _Decodeur As Decoder
    Private _ObjetSync As New Object
    Private Const TAILLE_BUFFER_TCP As Integer = 1024
    Private Const TAILLE_BUFFER_TAMPON As Integer = 8192

    Public Event ConnectionChanged(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Raised on the thread of the read callback once the text is in the buffer, and before the
    ''' next read is posted, so handlers see the buffer with no append under way.
    ''' </summary>
    Public Event DataReceived(sender As Object, e As IpEventArgs)

    Public ReadOnly Property Connecte As Boolean
        Get
            Return _Connecte
        End Get
    End Property

#Region "Connexion"
    Public Sub New()
        _Connecte = False
    End Sub

    ''' <summary>
    ''' Connects synchronously; a PortLocal of 0 lets the system choose the local port. The buffer is
    ''' emptied for the new connection. On failure the exception is logged and rethrown, with
    ''' Connecte False.
    ''' </summary>
    Public Sub OuvrirConnexion(Adresse As String, Port As Integer, PortLocal As Integer)
        Dim ClientTcp As TcpClient = Nothing
        Dim AsyncOperation As AsyncOperation
        FermerSocket()
        Try
            ClientTcp = New TcpClient(New IPEndPoint(IPAddress.Any, PortLocal))
            ClientTcp.Connect(Adresse, Port)
            SyncLock _ObjetSync
                _ClientTcp = ClientTcp
                _Stream = ClientTcp.GetStream
                _IpDistanteEndPoint = ClientTcp.Client.RemoteEndPoint
                _StringBuffer.Remove(0, _StringBuffer.Length)
                _Decodeur = _Encodage.GetDecoder
                _Connecte = True
                AsyncOperation = New AsyncOperation(_Stream, TAILLE_BUFFER_TCP)
                AsyncOperation.Stream.BeginRead(AsyncOperation.Buffer, 0, AsyncOperation.Buffer.Length, New AsyncCallback(AddressOf OnReadCallBack), AsyncOperation)
            End SyncLock
        Catch ex As Exception
            If ClientTcp IsNot Nothing Then ClientTcp.Close()
            TraceApp.Ecrire(ex)
            Throw
        End Try
        LogInfo(TraceLevel.Info, "Connecté")
        RaiseEvent ConnectionChanged(Me, New EventArgs)
    End Sub
#End Region

#Region "Reception données"
    Private Sub OnReadCallBack(ar As IAsyncResult)
        Dim AsyncOperation As AsyncOperation = ar.AsyncState
        Dim OctetsLus As Integer
        Dim IpDistante As IPEndPoint
        Try
            OctetsLus = AsyncOperation.Stream.EndRead(ar)
        Catch ex As Exception
            ' A socket closed here or reset by the peer ends the chain like a zero-byte read.
            OctetsLus = 0
        End Try
        If OctetsLus = 0 Then
            Deconnecter(AsyncOperation.Stream)
            Exit Sub
        End If
        LogInfo(TraceLevel.Verbose, "Réception données (" & OctetsLus & " Octets)")
        SyncLock _ObjetSync
            If AsyncOperation.Stream IsNot _Stream Then Exit Sub
            Dim Caracteres(_Encodage.GetMaxCharCount(OctetsLus)) As Char
            _StringBuffer.Append(Caracteres, 0, _Decodeur.GetChars(AsyncOperation.Buffer, 0, OctetsLus, Caracteres, 0))
            ' Keeps only the newest characters, as ServeurTcp does for each client.
            If _StringBuffer.Length > TAILLE_BUFFER_TAMPON Then
                _StringBuffer.Remove(0, _StringBuffer.Length - TAILLE_BUFFER_TAMPON)
            End If
            IpDistante = _IpDistanteEndPoint
        End SyncLock
        RaiseEvent DataReceived(Me, New IpEventArgs(IpDistante))
        Try
            AsyncOperation.Stream.BeginRead(AsyncOperation.Buffer, 0, AsyncOperation.Buffer.Length, New AsyncCallback(AddressOf OnReadCallBack), AsyncOperation)
        Catch ex As Exception
            Deconnecter(AsyncOperation.Stream)
        End Try
    End Sub
#End Region

#Region "Envoi données"
    ''' <summary>
    ''' Starts an asynchronous write and returns at once. While not connected nothing is sent; a
    ''' failed write is logged and counts as a drop.
    ''' </summary>
    Public Sub EnvoyerDonnees(Chaine As String)
        Try
            Dim Octets() As Byte = _Encodage.GetBytes(Chaine)
            LogInfo(TraceLevel.Verbose, "Envoi données (" & Octets.Length & " Octets)")
            SyncLock _ObjetSync
                If _Connecte Then
                    _Stream.BeginWrite(Octets, 0, Octets.Length, New AsyncCallback(AddressOf OnWriteCallBack), _Stream)
                End If
            End SyncLock
        Catch ex As Exception
            TraceApp.Ecrire(TraceLevel.Warning, ex)
        End Try
    End Sub

    Private Sub OnWriteCallBack(ar As IAsyncResult)
        Dim Stream As NetworkStream = ar.AsyncState
        Try
            Stream.EndWrite(ar)
        Catch ex As Exception
            TraceApp.Ecrire(TraceLevel.Warning, ex)
            Deconnecter(Stream)
        End Try
    End Sub
#End Region

#Region "Gestion du buffer"
    ''' <summary>
    ''' Returns a copy of the received text; it stays in place until SupprimerBuffer removes it.
    ''' </summary>
    Public Function ObtenirBuffer() As String
        SyncLock _ObjetSync
            Return _StringBuffer.ToString
        End SyncLock
    End Function

    ''' <summary>
    ''' A range running past the end clears the whole buffer, as in ServeurTcp.
    ''' </summary>
    Public Sub SupprimerBuffer(IndexDebut As Integer, Longueur As Integer)
        SyncLock _ObjetSync
            If IndexDebut + Longueur <= _StringBuffer.Length Then
                _StringBuffer.Remove(IndexDebut, Longueur)
            Else
                _StringBuffer.Remove(0, _StringBuffer.Length)
            End If
        End SyncLock
    End Sub
#End Region

#Region "Fermeture"
    ''' <summary>
    ''' Raises ConnectionChanged only when a connection was open.
    ''' </summary>
    Public Sub FermerConnexion()
        If FermerSocket() Then
            LogInfo(TraceLevel.Info, "Déconnecté")
            RaiseEvent ConnectionChanged(Me, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' A drop seen by a callback closes the connection it belongs to, and only if that connection
    ''' is still the current one.
    ''' </summary>
    Private Sub Deconnecter(Stream As NetworkStream)
        Dim Deconnexion As Boolean
        SyncLock _ObjetSync
            Deconnexion = Stream Is _Stream AndAlso FermerSocket()
        End SyncLock
        If Deconnexion Then
            LogInfo(TraceLevel.Info, "Connexion perdue")
            RaiseEvent ConnectionChanged(Me, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Closes the socket without raising any event and returns whether it was connected.
    ''' </summary>
    Private Function FermerSocket() As Boolean
        SyncLock _ObjetSync
            Dim EtaitConnecte As Boolean = _Connecte
            If _ClientTcp IsNot Nothing Then
                _Stream.Close()
                _ClientTcp.Close()
                _ClientTcp = Nothing
                _Stream = Nothing
            End If
            _Connecte = False
            Return EtaitConnecte
        End SyncLock
    End Function
#End Region

#Region "Utilitaires"
    Private Sub LogInfo(TypeMessage As TraceLevel, Texte As String)
        If _IpDistanteEndPoint IsNot Nothing Then
            TraceApp.Ecrire(TypeMessage, "Client TCP (" & _IpDistanteEndPoint.ToString & ") : " & Texte)
        Else
            TraceApp.Ecrire(TypeMessage, "Client TCP (?) : " & Texte)
        End If
    End Sub

    ''' <summary>
    ''' State of one read: the stream it was posted on and the byte buffer it fills.
    ''' </summary>
    Private Class AsyncOperation
        Public Stream As NetworkStream
        Public Buffer As Byte()
        Public Sub New(Stream As NetworkStream, TailleBuffer As Integer)
            Me.Stream = Stream
            ReDim Buffer(TailleBuffer - 1)
        End Sub
    End Class
#End Region

End Class
