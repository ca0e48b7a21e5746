' Transfers files to and from an FTP server on a background thread, and reports progress and final
' status through events. Each public transfer or test call stores its arguments in fields, sets
' _AnnulerTransfert to False and _ConnexionEnCours to True, then starts a worker thread. That
' worker builds requests with CreerConnexion and raises ResultatCommande when done, unless the run
' was cancelled. Uploads go to a ".tmp" name and are renamed to the destination only after all
' data is sent; directory listings from ListerFichiers decide which deletes are needed.
' FermerConnexion cancels the running worker through the shared _AnnulerTransfert flag, and aborts
' it if it does not stop within two seconds.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Syvivex.MyTrace

''' <summary>
''' One instance tracks one worker at a time: every start call replaces _MonThreadFtp and the path
''' fields. Both events are raised on the worker thread, not on the caller's thread.
''' </summary>
Public Class FTP

    ''' <summary>
    ''' The latest worker started; FermerConnexion waits on, and if needed aborts, only this thread.
    ''' </summary>
    Private _MonThreadFtp As Thread
    Private _Hote As String
    Private _Port As Integer
    Private _Utilisateur As String
    Private _MotPasse As String
    ''' <summary>
    ''' Timeout in seconds; CreerConnexion multiplies it by 1000 for FtpWebRequest.Timeout, so 30
    ''' gives 30000 ms.
    ''' </summary>
    Private _TempsAttente As Integer
    Private _ModePassif As Boolean
    ''' <summary>
    ''' Paired by index with _FichierDestination: entry i of one is copied to entry i of the other.
    ''' The loops run over _FichierSource.Length, so the destination array needs at least as many
    ''' entries.
    ''' </summary>
    Private _FichierSource() As String
    Private _FichierDestination() As String
    ''' <summary>
    ''' Set only by TesterConnexion and read only by ThreadTesterConnexion.
    ''' </summary>
    Private _RepertoireDistant As String
    Private _AfficherProgression As Boolean
    ''' <summary>
    ''' Written by FermerConnexion on the caller's thread and polled once per buffer in the transfer
    ''' and listing loops. When it is True at the end of a transfer, ResultatCommande is not raised.
    ''' </summary>
    Private _AnnulerTransfert As Boolean
    Private _ConnexionEnCours As Boolean

    ''' <summary>
    ''' Percentage of all bytes of the current batch; raised only when AfficherProgression was True
    ''' as the worker started.
    ''' </summary>
    Public Event TransfertProgression(ByVal Pourcentage As Integer)
    ''' <summary>
    ''' Raised from the worker. CodeRetour is the status of the last FTP command, or -1 after an
    ''' exception. ReponseServeur holds one "[code] Action &gt; path" line per command, plus the
    ''' exception message if one occurred.
    ''' </summary>
    Public Event ResultatCommande(ByVal CodeRetour As Integer, ByVal ReponseServeur As String)

    Private _MonNetworkCredential As NetworkCredential

    ''' <summary>
    ''' Bytes moved per read in every copy and listing loop; cancel and progress are checked once
    ''' per chunk.
    ''' </summary>
    Private Const TAILLE_BUFFER As Integer = 2048

    Public ReadOnly Property Hote() As String
        Get
            Return _Hote
        End Get
    End Property
    Public ReadOnly Property Port() As Integer
        Get
            Return _Port
        End Get
    End Property
    Public ReadOnly Property Utilisateur() As String
        Get
            Return _Utilisateur
        End Get
    End Property
    Public ReadOnly Property MotPasse() As String
        Get
            Return _MotPasse
        End Get
    End Property
    Public ReadOnly Property TempsAttente() As Integer
        Get
            Return _TempsAttente
        End Get
    End Property
    Public ReadOnly Property ModePassif() As Boolean
        Get
            Return _ModePassif
        End Get
    End Property
    Public ReadOnly Property ConnexionEnCours() As Boolean
        Get
            Return _ConnexionEnCours
        End Get
    End Property
    ''' <summary>
    ''' Read once at the start of a transfer to compute the byte total. Turning it on mid-run leaves
    ''' the total at 0, so no progress event fires for that run.
    ''' </summary>
    Public Property AfficherProgression() As Boolean
        Get
            Return _AfficherProgression
        End Get
        Set(value As Boolean)
            _AfficherProgression = value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the settings and builds the credential; nothing touches the network until a
    ''' transfer or test starts.
    ''' </summary>
    Public Sub New(ByVal Hote As String, ByVal Port As Integer, ByVal Utilisateur As String, ByVal MotPasse As String, ByVal TempsAttente As Integer, ByVal ModePassif As Boolean)
        _Hote = Hote
        _Port = Port
        _Utilisateur = Utilisateur
        _MotPasse = MotPasse
        _TempsAttente = TempsAttente
        _ModePassif = ModePassif
        _MonNetworkCredential = New NetworkCredential(Utilisateur, MotPasse)
        _AnnulerTransfert = False
        _AfficherProgression = False
        _ConnexionEnCours = False
    End Sub

    Public Sub EnvoyerFichiers(ByVal FichierSource() As String, ByVal FichierDestination() As String)
        _FichierSource = FichierSource
        _FichierDestination = FichierDestination
        _AnnulerTransfert = False
        _ConnexionEnCours = True
        _MonThreadFtp = New Thread(AddressOf ThreadEnvoyerFichiers)
        _MonThreadFtp.Start()
    End Sub

    ''' <summary>
    ''' Single-file form: wraps both paths in one-element arrays.
    ''' </summary>
    Public Sub EnvoyerFichiers(ByVal FichierSource As String, ByVal FichierDestination As String)
        EnvoyerFichiers({FichierSource}, {FichierDestination})
    End Sub

    ''' <summary>
    ''' Starts downloading the remote paths in FichierSource to the local paths in
    ''' FichierDestination, and returns at once; results arrive through the events.
    ''' </summary>
    Public Sub TelechargerFichiers(ByVal FichierSource() As String, ByVal FichierDestination() As String)
        _FichierSource = FichierSource
        _FichierDestination = FichierDestination
        _AnnulerTransfert = False
        _ConnexionEnCours = True
        _MonThreadFtp = New Thread(AddressOf ThreadTelechargerFichiers)
        _MonThreadFtp.Start()
    End Sub

    Public Sub TelechargerFichiers(ByVal FichierSource As String, ByVal FichierDestination As String)
        TelechargerFichiers({FichierSource}, {FichierDestination})
    End Sub

    ''' <summary>
    ''' Checks that the server accepts a listing of a directory. A path containing a dot is cut just
    ''' after its last "/", so "/in/data.csv" becomes "/in/", while "/in/out" is kept whole. A dot
    ''' with no "/" gives an empty path.
    ''' </summary>
    Public Sub TesterConnexion(ByVal RepertoireDistant As String)
        Dim IndexDot As Integer
        IndexDot = RepertoireDistant.LastIndexOf("."c)
        If IndexDot = -1 Then
            _RepertoireDistant = RepertoireDistant
        Else
            _RepertoireDistant = RepertoireDistant.Substring(0, RepertoireDistant.LastIndexOf("/"c) + 1)
        End If
        _AnnulerTransfert = False
        _ConnexionEnCours = True
        _MonThreadFtp = New Thread(AddressOf ThreadTesterConnexion)
        _MonThreadFtp.Start()
    End Sub

    Private Function CreerConnexion(ByVal RepertoireFichier As String) As FtpWebRequest
        Dim ReturnValue As FtpWebRequest = Nothing
        ReturnValue = CType(WebRequest.Create("ftp://" & _Hote & ":" & _Port.ToString & RepertoireFichier), FtpWebRequest)
        ReturnValue.Credentials = _MonNetworkCredential
        ReturnValue.Timeout = _TempsAttente * 1000
        ReturnValue.UsePassive = _ModePassif
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Sends a request that needs no data stream and returns its numeric status code. Any exception
    ''' is passed to TraceApp.Ecrire and turned into -1 instead of propagating. OctetsTotal receives
    ''' the reply's ContentLength on success.
    ''' </summary>
    Private Function ExecuterCommande(ByVal ftpRequest As FtpWebRequest, Optional ByRef OctetsTotal As Long = 0) As Integer
        Try
            Dim ftpResponse As FtpWebResponse
            ftpResponse = CType(ftpRequest.GetResponse, FtpWebResponse)
            ExecuterCommande = ftpResponse.StatusCode
            OctetsTotal = ftpResponse.ContentLength
            ftpResponse.Close()
        Catch ex As Exception
            TraceApp.Ecrire(ex)
            ExecuterCommande = -1
        End Try
    End Function

    ''' <summary>
    ''' Upload worker. Each file is written under its destination name plus ".tmp" and only then
    ''' renamed, so the destination name is replaced only after a complete upload. Listings taken
    ''' before the loop decide whether a leftover ".tmp" or an existing destination must be deleted
    ''' first.
    ''' </summary>
    Private Sub ThreadEnvoyerFichiers()
        Dim CodeRetour As Integer
        Dim dbBuffer(TAILLE_BUFFER - 1) As Byte
        Dim ftpRequest As FtpWebRequest = Nothing
        Dim ftpResponse As FtpWebResponse
        Dim Boucle As Integer
        Dim ftpStream As Stream = Nothing
        Dim FichierSourceStream As FileStream = Nothing
        Dim FichierDistantTemp As String
        Dim IndexInfoFichier As Integer
        Dim OctetsRecus As Integer
        Dim OctetsTotal As Long
        Dim OctetsLus As Long
        ' Nothing is DateTime.MinValue, so the first change of percentage passes the 500 ms test
        ' at once.
        Dim DerniereProgression As DateTime = Nothing
        Dim ProgressionCourante As Integer
        Dim ProgressionPrecedente As Integer
        Dim RepertoireDistantList As HashSet(Of String)
        Dim InfoFichiersDistants As List(Of FtpInfoFichier)
        Dim ReponseServeur As New StringBuilder

        RepertoireDistantList = New HashSet(Of String)
        InfoFichiersDistants = New List(Of FtpInfoFichier)

        Try
            OctetsTotal = 0
            OctetsLus = 0
            DerniereProgression = Nothing
            ProgressionCourante = 0
            ProgressionPrecedente = 0
            ' The HashSet keeps each remote directory once: "/in/a.txt" and "/in/b.txt" both give
            ' "/in/".
            For Boucle = 0 To _FichierSource.Length - 1
                RepertoireDistantList.Add(_FichierDestination(Boucle).Substring(0, _FichierDestination(Boucle).LastIndexOf("/"c) + 1))
            Next
            For Boucle = 0 To RepertoireDistantList.Count - 1
                ' Name-only listings, used just to know which remote names exist. A failed listing
                ' yields no entries, so no delete is attempted in that directory.
                InfoFichiersDistants.AddRange(ListerFichiers(RepertoireDistantList(Boucle), False))
            Next
            ' Sizes of all local files are summed up front, so the percentage covers the whole
            ' batch rather than each file.
            If _AfficherProgression Then
                For Boucle = 0 To _FichierSource.Length - 1
                    FichierSourceStream = New FileStream(_FichierSource(Boucle), FileMode.Open, IO.FileAccess.Read, FileShare.ReadWrite)
                    OctetsTotal += FichierSourceStream.Length
                    FichierSourceStream.Close()
                Next
            End If
            For Boucle = 0 To _FichierSource.Length - 1
                FichierDistantTemp = _FichierDestination(Boucle) & ".tmp"
                ' A ".tmp" with this name found in the listing is deleted before the new upload.
                IndexInfoFichier = RechercheIndexFtpInfoFichier(InfoFichiersDistants, FichierDistantTemp)
                If IndexInfoFichier <> -1 Then
                    ftpRequest = CreerConnexion(FichierDistantTemp)
                    ftpRequest.Method = WebRequestMethods.Ftp.DeleteFile
                    CodeRetour = ExecuterCommande(ftpRequest)
                    ReponseServeur.AppendLine("[" & CodeRetour & "] DeleteFile > " & FichierDistantTemp)
                End If
                ftpRequest = CreerConnexion(FichierDistantTemp)
                ftpRequest.Method = WebRequestMethods.Ftp.UploadFile
                ' GetRequestStream opens the data connection; bytes are sent as they are written
                ' below.
                ftpStream = ftpRequest.GetRequestStream
                FichierSourceStream = New FileStream(_FichierSource(Boucle), FileMode.Open, IO.FileAccess.Read, FileShare.ReadWrite)
                OctetsRecus = FichierSourceStream.Read(dbBuffer, 0, dbBuffer.Length)
                Do Until OctetsRecus = 0
                    ftpStream.Write(dbBuffer, 0, OctetsRecus)
                    OctetsLus += OctetsRecus
                    ' The cancel check follows the write, so the chunk just read is still sent
                    ' before leaving the loop.
                    If _AnnulerTransfert Then Exit Do
                    If _AfficherProgression Then
                        If OctetsTotal <> 0 Then
                            ' Percentage over the whole batch: 3000 of 8000 bytes is 37.5, which
                            ' Math.Round takes to 38 because midpoints go to the even neighbour.
                            ProgressionCourante = Math.Round(OctetsLus / OctetsTotal * 100)
                            If ProgressionCourante <> ProgressionPrecedente Then
                                ' Throttle: a new percentage is raised only if at least 500 ms
                                ' have passed since the last one. A change skipped here is not
                                ' replayed later.
                                If DateTime.Now.Subtract(DerniereProgression).TotalMilliseconds >= 500 Then
                                    DerniereProgression = DateTime.Now
                                    ProgressionPrecedente = ProgressionCourante
                                    RaiseEvent TransfertProgression(ProgressionCourante)
                                End If
                            End If
                        End If
                    End If
                    OctetsRecus = FichierSourceStream.Read(dbBuffer, 0, dbBuffer.Length)
                Loop
                ' Closing the request stream ends the upload; GetResponse then returns the
                ' server's final status for it.
                ftpStream.Close()
                FichierSourceStream.Close()
                ftpResponse = CType(ftpRequest.GetResponse, FtpWebResponse)
                CodeRetour = ftpResponse.StatusCode
                ReponseServeur.AppendLine("[" & CodeRetour & "] UploadFile > " & FichierDistantTemp)
                ftpResponse.Close()
                ' After a cancel, the partial ".tmp" stays on the server and the destination is
                ' left as it was.
                If _AnnulerTransfert = False Then
                    ' The listing from before the loop tells whether the destination exists; if it
                    ' does, it is deleted so the rename can take its name.
                    IndexInfoFichier = RechercheIndexFtpInfoFichier(InfoFichiersDistants, _FichierDestination(Boucle))
                    If IndexInfoFichier <> -1 Then
                        ftpRequest = CreerConnexion(_FichierDestination(Boucle))
                        ftpRequest.Method = WebRequestMethods.Ftp.DeleteFile
                        CodeRetour = ExecuterCommande(ftpRequest)
                        ReponseServeur.AppendLine("[" & CodeRetour & "] DeleteFile > " & _FichierDestination(Boucle))
                    End If
                    ftpRequest = CreerConnexion(FichierDistantTemp)
                    ftpRequest.Method = WebRequestMethods.Ftp.Rename
                    ' RenameTo gets only the file name, so the file stays in the directory of the
                    ' ".tmp".
                    ftpRequest.RenameTo = IO.Path.GetFileName(_FichierDestination(Boucle))
                    CodeRetour = ExecuterCommande(ftpRequest)
                    ReponseServeur.AppendLine("[" & CodeRetour & "] Rename > " & FichierDistantTemp)
                End If
                ' A cancel also leaves the files after this one untouched.
                If _AnnulerTransfert Then Exit For
            Next
        Catch ex As ThreadAbortException
            ' FermerConnexion aborts the thread when it does not stop in time; setting the flag
            ' counts this run as cancelled.
            _AnnulerTransfert = True
        Catch ex As Exception
            ' Any other failure ends the whole batch: later files are not sent. The event then
            ' reports -1, with the message appended to the lines gathered so far.
            TraceApp.Ecrire(ex)
            CodeRetour = -1
            ReponseServeur.AppendLine(ex.Message)
        Finally
            ' Closes a local file left open when an exception interrupted the copy.
            If FichierSourceStream IsNot Nothing Then FichierSourceStream.Close()
        End Try
        _ConnexionEnCours = False
        ' A cancelled run raises no ResultatCommande; ConnexionEnCours turning False is then the
        ' only sign of the end.
        If _AnnulerTransfert = False Then
            RaiseEvent ResultatCommande(CodeRetour, ReponseServeur.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Download worker: copies each remote file in chunks to its local path. Remote sizes serve
    ''' only the percentage, so detailed listings are fetched only when AfficherProgression is True.
    ''' </summary>
    Private Sub ThreadTelechargerFichiers()
        Dim CodeRetour As Integer
        Dim dbBuffer(TAILLE_BUFFER - 1) As Byte
        Dim ftpRequest As FtpWebRequest
        Dim ftpResponse As FtpWebResponse
        Dim Boucle As Integer
        Dim ftpStream As Stream = Nothing
        Dim FichierLocal As FileStream = Nothing
        Dim IndexInfoFichier As Integer
        Dim OctetsRecus As Integer
        Dim OctetsTotal As Long
        Dim OctetsLus As Long
        Dim DerniereProgression As DateTime
        Dim ProgressionCourante As Integer
        Dim ProgressionPrecedente As Integer
        Dim RepertoireDistantList As HashSet(Of String)
        Dim InfoFichiersDistants As List(Of FtpInfoFichier)
        Dim ReponseServeur As New StringBuilder

        RepertoireDistantList = New HashSet(Of String)
        InfoFichiersDistants = New List(Of FtpInfoFichier)
        Try
            OctetsTotal = 0
            OctetsLus = 0
            DerniereProgression = Nothing
            ProgressionCourante = 0
            ProgressionPrecedente = 0
            If _AfficherProgression Then
                For Boucle = 0 To _FichierSource.Length - 1
                    ' Directories come from the remote source paths here, since those are the
                    ' files being read.
                    RepertoireDistantList.Add(_FichierSource(Boucle).Substring(0, _FichierSource(Boucle).LastIndexOf("/"c) + 1))
                Next
                For Boucle = 0 To RepertoireDistantList.Count - 1
                    ' Detailed listings carry the size column that FtpInfoFichier parses into
                    ' Taille.
                    InfoFichiersDistants.AddRange(ListerFichiers(RepertoireDistantList(Boucle), True))
                Next
                For Boucle = 0 To _FichierSource.Length - 1
                    IndexInfoFichier = RechercheIndexFtpInfoFichier(InfoFichiersDistants, _FichierSource(Boucle))
                    ' A source not found in the listing adds nothing to the total.
                    If IndexInfoFichier <> -1 Then OctetsTotal += InfoFichiersDistants(IndexInfoFichier).Taille
                Next
            End If
            For Boucle = 0 To _FichierSource.Length - 1
                ftpRequest = CreerConnexion(_FichierSource(Boucle))
                ftpRequest.Method = WebRequestMethods.Ftp.DownloadFile
                ' GetResponse requests the file and opens its data stream; a remote file that
                ' cannot be read throws here and ends the batch.
                ftpResponse = CType(ftpRequest.GetResponse, FtpWebResponse)
                ftpStream = ftpResponse.GetResponseStream
                ' FileMode.Create replaces any existing local file of that name.
                FichierLocal = New FileStream(_FichierDestination(Boucle), FileMode.Create)
                OctetsRecus = ftpStream.Read(dbBuffer, 0, dbBuffer.Length)
                Do Until OctetsRecus = 0
                    FichierLocal.Write(dbBuffer, 0, OctetsRecus)
                    OctetsLus += OctetsRecus
                    If _AnnulerTransfert Then Exit Do
                    If _AfficherProgression Then
                        If OctetsTotal <> 0 Then
                            ProgressionCourante = Math.Round(OctetsLus / OctetsTotal * 100)
                            If ProgressionCourante <> ProgressionPrecedente Then
                                If DateTime.Now.Subtract(DerniereProgression).TotalMilliseconds >= 500 Then
                                    DerniereProgression = DateTime.Now
                                    ProgressionPrecedente = ProgressionCourante
                                    RaiseEvent TransfertProgression(ProgressionCourante)
                                End If
                            End If
                        End If
                    End If
                    OctetsRecus = ftpStream.Read(dbBuffer, 0, dbBuffer.Length)
                Loop
                ' The status is read only after all data has been drained from the stream.
                CodeRetour = ftpResponse.StatusCode
                ReponseServeur.AppendLine("[" & CodeRetour & "] DownloadFile > " & _FichierSource(Boucle))
                FichierLocal.Close()
                ftpStream.Close()
                ftpResponse.Close()
                ' A cancel leaves the local files after this one untouched.
                If _AnnulerTransfert Then Exit For
            Next
        Catch ex As ThreadAbortException
            _AnnulerTransfert = True
        Catch ex As Exception
            TraceApp.Ecrire(ex)
            CodeRetour = -1
            ReponseServeur.AppendLine(ex.Message)
        Finally
            If FichierLocal IsNot Nothing Then FichierLocal.Close()
        End Try
        _ConnexionEnCours = False
        If _AnnulerTransfert = False Then
            RaiseEvent ResultatCommande(CodeRetour, ReponseServeur.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Lists _RepertoireDistant once. Success reports the status code with empty text; failure
    ''' reports -1 with the exception message. ResultatCommande is raised here whatever the cancel
    ''' flag says.
    ''' </summary>
    Private Sub ThreadTesterConnexion()
        Dim CodeRetour As Integer
        Dim ftpRequest As FtpWebRequest
        Dim ftpResponse As FtpWebResponse
        Dim ReponseServeur As String
        Try
            ftpRequest = CreerConnexion(_RepertoireDistant)
            ftpRequest.Method = WebRequestMethods.Ftp.ListDirectory
            ftpResponse = CType(ftpRequest.GetResponse, FtpWebResponse)
            CodeRetour = ftpResponse.StatusCode
            ReponseServeur = ""
            ftpResponse.Close()
        Catch ex As Exception
            TraceApp.Ecrire(ex)
            CodeRetour = -1
            ReponseServeur = ex.Message
        End Try
        _ConnexionEnCours = False
        RaiseEvent ResultatCommande(CodeRetour, ReponseServeur)
    End Sub

    ''' <summary>
    ''' Blocks the caller: it raises the cancel flag and gives the worker 2 seconds to notice it at
    ''' its next chunk, then aborts it and waits without limit. It does nothing when no worker was
    ''' started or the worker has already ended.
    ''' </summary>
    Public Sub FermerConnexion()
        If (_MonThreadFtp IsNot Nothing) Then
            If _MonThreadFtp.IsAlive Then
                _AnnulerTransfert = True
                If _MonThreadFtp.Join(2000) = False Then
                    _MonThreadFtp.Abort()
                    _MonThreadFtp.Join()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns one FtpInfoFichier per line of a remote directory listing; ModeDetail picks the
    ''' detailed listing, which carries sizes, over the name-only one. An exception or a cancel
    ''' during the read returns an empty array, which callers read as no files there.
    ''' </summary>
    Private Function ListerFichiers(ByVal RepertoireDistant As String, ByVal ModeDetail As Boolean) As FtpInfoFichier()
        Dim dbBuffer(TAILLE_BUFFER - 1) As Byte
        Dim CodeRetour As Integer
        Dim ftpRequest As FtpWebRequest
        Dim ftpResponse As FtpWebResponse
        Dim Boucle As Integer
        Dim ReponseServeur As StringBuilder = New StringBuilder
        Dim InfoFichiers As List(Of FtpInfoFichier) = New List(Of FtpInfoFichier)
        Dim ListeTemp() As String
        Dim OctetsRecus As Integer

        Try
            ftpRequest = CreerConnexion(RepertoireDistant)
            If ModeDetail = False Then
                ftpRequest.Method = WebRequestMethods.Ftp.ListDirectory
            Else
                ftpRequest.Method = WebRequestMethods.Ftp.ListDirectoryDetails
            End If
            ftpResponse = CType(ftpRequest.GetResponse, FtpWebResponse)
            Dim ftpStream As Stream = ftpResponse.GetResponseStream
            OctetsRecus = ftpStream.Read(dbBuffer, 0, dbBuffer.Length)
            Do Until OctetsRecus = 0
                ReponseServeur.Append(Encoding.Default.GetString(dbBuffer, 0, OctetsRecus))
                If _AnnulerTransfert Then Exit Do
                OctetsRecus = ftpStream.Read(dbBuffer, 0, dbBuffer.Length)
            Loop
            CodeRetour = ftpResponse.StatusCode
            ftpStream.Close()
            ftpResponse.Close()
        Catch ex As Exception
            TraceApp.Ecrire(ex)
            Return InfoFichiers.ToArray
        End Try

        If _AnnulerTransfert = False Then
            ' Lines are split on CR LF and blank ones are dropped. Lines ending in "." are
            ' skipped, which leaves out the "." and ".." entries.
            ListeTemp = ReponseServeur.ToString.Split(New String() {vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
            For Boucle = 0 To ListeTemp.Length - 1
                If ListeTemp(Boucle).EndsWith(".") = False Then
                    InfoFichiers.Add(New FtpInfoFichier(RepertoireDistant, ListeTemp(Boucle)))
                End If
            Next
        End If
        Return InfoFichiers.ToArray
    End Function

    ''' <summary>
    ''' Linear search for an exact, case-sensitive ordinal match on the full path; returns the first
    ''' index, or -1. The path must be built like FichierComplet, whose directory part always ends
    ''' in "/".
    ''' </summary>
    Private Function RechercheIndexFtpInfoFichier(ByVal InfoFichiers As List(Of FtpInfoFichier), ByVal FichierComplet As String) As Integer
        For Boucle = 0 To InfoFichiers.Count - 1
            If String.CompareOrdinal(FichierComplet, InfoFichiers(Boucle).FichierComplet) = 0 Then
                Return Boucle
            End If
        Next
        Return -1
    End Function

End Class

''' <summary>
''' One entry of a remote listing; all values are fixed by the constructor.
''' </summary>
Public Class FtpInfoFichier
    Private _NomFichier As String
    Private _Repertoire As String
    Private _FichierComplet As String
    Private _Taille As Long

    Public ReadOnly Property NomFichier() As String
        Get
            Return _NomFichier
        End Get
    End Property
    Public ReadOnly Property Repertoire() As String
        Get
            Return _Repertoire
        End Get
    End Property
    Public ReadOnly Property FichierComplet() As String
        Get
            Return _FichierComplet
        End Get
    End Property
    Public ReadOnly Property Taille() As Long
        Get
            Return _Taille
        End Get
    End Property

    ''' <summary>
    ''' Splits the line on spaces and tabs. More than eight tokens is read as a Unix-style detailed
    ''' line (permissions, links, owner, group, size, three date/time tokens, name), so token 4 is
    ''' the size and token 8 the name: "-rw-r--r-- 1 u g 1024 m d t a.txt" gives 1024 and "a.txt".
    ''' Shorter lines are a plain name, and a size that does not parse stays 0.
    ''' </summary>
    Public Sub New(ByVal RepertoireDistant As String, ByVal ReponseServeur As String)
        Dim InfoTemp() As String

        InfoTemp = ReponseServeur.Split(New String() {" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)
        If InfoTemp.Length > 8 Then
            Long.TryParse(InfoTemp(4), _Taille)
            _NomFichier = InfoTemp(8)
        Else
            _NomFichier = InfoTemp(0)
        End If

        ' The directory always ends in "/", so "/in" and "/in/" both give a FichierComplet of
        ' "/in/a.txt".
        If RepertoireDistant.EndsWith("/") = False Then
            _Repertoire = RepertoireDistant & "/"
        Else
            _Repertoire = RepertoireDistant
        End If

        _FichierComplet = _Repertoire & _NomFichier
    End Sub
End Class
