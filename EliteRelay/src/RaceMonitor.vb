' Keeps an in-memory picture of a race and turns it into text records, one per line, each starting
' with a "$" tag and ending in CRLF. Callers push data through the Donnees* methods into nested
' objects for the clock, the race, the circuit, the categories and the competitors. Every property
' setter raises a change flag only when the stored value really differs, and producing a record
' clears that flag, so each ObtenirDonnees call sends only what changed since the previous call
' unless a refresh or a new client forces everything out. Before building its output,
' ObtenirDonnees reranks all competitors, and this can raise ranking flags of its own.
' Initialisation resets the whole model, and CourseEnCours must be True for anything other than
' the "$I" record to be sent.
Imports System.Text

Public Class RaceMonitor

    ''' <summary>
    ''' Flag states of the race; the Drapeau setter of TempsCourse maps each one to the fixed text
    ''' sent in the "$F" record.
    ''' </summary>
    Public Enum EnumDrapeau
        Aucun
        Vert
        Jaune
        Rouge
        Damier
    End Enum

#Region " Class Private et Enum "
    ''' <summary>
    ''' Clock state of the race. TimeSpan.MinValue in TempsRestant or TempsEcoule means the value is
    ''' unknown and is sent as an empty field. It has no change flag and is sent only through
    ''' ObtenirDonneesTempsCourse, never by ObtenirDonnees.
    ''' </summary>
    Private Class TempsCourse

        Public TourRestant As String
        Public TempsRestant As TimeSpan
        Public HeureJour As TimeSpan
        Public TempsEcoule As TimeSpan

        ''' <summary>
        ''' Only the Drapeau setter updates this field and _TexteDrapeau, so the flag and its text
        ''' always change together.
        ''' </summary>
        Private _Drapeau As EnumDrapeau
        Private _TexteDrapeau As String
        Public Property Drapeau() As EnumDrapeau
            Get
                Return _Drapeau
            End Get
            Set(ByVal value As EnumDrapeau)
                _Drapeau = value
                Select Case _Drapeau
                    Case EnumDrapeau.Aucun
                        _TexteDrapeau = ""
                    Case EnumDrapeau.Vert
                        ' "Green " and "Red   " are padded with spaces to six characters, the same
                        ' length as "Yellow" and "Finish".
                        _TexteDrapeau = "Green "
                    Case EnumDrapeau.Jaune
                        _TexteDrapeau = "Yellow"
                    Case EnumDrapeau.Rouge
                        _TexteDrapeau = "Red   "
                    Case EnumDrapeau.Damier
                        _TexteDrapeau = "Finish"
                End Select
            End Set
        End Property

        Public Sub New()
            Me.TourRestant = ""
            Me.TempsRestant = TimeSpan.MinValue
            Me.HeureJour = TimeSpan.Zero
            Me.TempsEcoule = TimeSpan.MinValue
            ' Assigned through the property rather than the field so that _TexteDrapeau also
            ' starts as the empty text.
            Me.Drapeau = EnumDrapeau.Aucun
        End Sub

        ''' <summary>
        ''' Builds the "$F" record: laps remaining unquoted, then the remaining time, time of day,
        ''' elapsed time and flag text, each quoted. For example, TourRestant "5", TempsRestant
        ''' 00:09:58, HeureJour 14:03:07, an unknown elapsed time and a green flag give
        ''' $F,5,"00:09:58","14:03:07","","Green ".
        ''' </summary>
        Public Function ObtenirDonnees() As String
            Dim TempsRestant As String
            Dim TempsEcoule As String

            If Me.TempsRestant = TimeSpan.MinValue Then
                TempsRestant = ""
            Else
                ' Only the Hours, Minutes and Seconds components are formatted, so whole days are
                ' dropped: a value of 1.02:00:00 is shown as 02:00:00.
                TempsRestant = String.Format("{0:D2}:{1:D2}:{2:D2}", Me.TempsRestant.Hours, Me.TempsRestant.Minutes, Me.TempsRestant.Seconds)
            End If

            If Me.TempsEcoule = TimeSpan.MinValue Then
                TempsEcoule = ""
            Else
                TempsEcoule = String.Format("{0:D2}:{1:D2}:{2:D2}", Me.TempsEcoule.Hours, Me.TempsEcoule.Minutes, Me.TempsEcoule.Seconds)
            End If

            Return "$F," & Me.TourRestant & ",""" & TempsRestant & """,""" & _
                    String.Format("{0:D2}:{1:D2}:{2:D2}", Me.HeureJour.Hours, Me.HeureJour.Minutes, Me.HeureJour.Seconds) & """,""" & TempsEcoule & _
                    """,""" & _TexteDrapeau & """" & vbCrLf
        End Function

    End Class

    ''' <summary>
    ''' Race number and name. A setter raises Changement only when the value really changes, and
    ''' ObtenirDonnees clears it, so a fresh Course is sent only after it is given different values
    ''' or when a refresh is forced.
    ''' </summary>
    Private Class Course

        Private _Changement As Boolean
        Public ReadOnly Property Changement() As Boolean
            Get
                Return _Changement
            End Get
        End Property

        Private _Numero As Integer
        Public Property Numero() As Integer
            Get
                Return _Numero
            End Get
            Set(ByVal value As Integer)
                If _Numero <> value Then
                    _Numero = value
                    _Changement = True
                End If
            End Set
        End Property

        Private _Nom As String
        Public Property Nom() As String
            Get
                Return _Nom
            End Get
            Set(ByVal value As String)
                ' The value is cut to 40 characters before the comparison, so a longer name whose
                ' first 40 characters match the stored one does not count as a change.
                If value.Length > 40 Then
                    value = value.Substring(0, 40)
                End If
                If Me._Nom <> value Then
                    _Nom = value
                    _Changement = True
                End If
            End Set
        End Property

        Public Sub New()
            Me._Numero = 0
            Me._Nom = ""
            Me._Changement = False
        End Sub

        ''' <summary>
        ''' Clears the flag and returns the "$B" record with the number unquoted and the name
        ''' quoted.
        ''' </summary>
        Public Function ObtenirDonnees() As String
            Me._Changement = False
            Return "$B," & CStr(Me._Numero) & ",""" & Me._Nom & """" & vbCrLf
        End Function

    End Class

    ''' <summary>
    ''' Circuit name, up to 40 characters, and distance, kept as text of up to 8 characters. Both
    ''' follow the same change-flag rules as Course.
    ''' </summary>
    Private Class Circuit

        Private _Changement As Boolean
        Public ReadOnly Property Changement() As Boolean
            Get
                Return _Changement
            End Get
        End Property

        Private _Nom As String
        Public Property Nom() As String
            Get
                Return _Nom
            End Get
            Set(ByVal value As String)
                If value.Length > 40 Then
                    value = value.Substring(0, 40)
                End If
                If Me._Nom <> value Then
                    Me._Nom = value
                    _Changement = True
                End If
            End Set
        End Property

        Private _Distance As String
        Public Property Distance() As String
            Get
                Return _Distance
            End Get
            Set(ByVal value As String)
                If value.Length > 8 Then
                    value = value.Substring(0, 8)
                End If
                If Me._Distance <> value Then
                    Me._Distance = value
                    _Changement = True
                End If
            End Set
        End Property

        Public Sub New()
            Me._Nom = ""
            Me.Distance = ""
            ' Reset after the Distance assignment, which goes through the setter, so that a new
            ' circuit always starts with no pending change.
            Me._Changement = False
        End Sub

        ''' <summary>
        ''' Clears the flag and returns the "$E" record with the name and distance both quoted.
        ''' </summary>
        Public Function ObtenirDonnees() As String
            Me._Changement = False
            Return "$E,""" & Me.Nom & """,""" & Me.Distance & """" & vbCrLf
        End Function

    End Class

    ''' <summary>
    ''' One category of competitors. Its number is its position in the list plus one, as assigned by
    ''' DonneesConcurrent.
    ''' </summary>
    Private Class Categorie

        Private _Changement As Boolean
        Public ReadOnly Property Changement() As Boolean
            Get
                Return _Changement
            End Get
        End Property

        Private _NumeroCategorie As Integer
        Public Property NumeroCategorie() As Integer
            Get
                Return _NumeroCategorie
            End Get
            Set(ByVal value As Integer)
                If _NumeroCategorie <> value Then
                    _NumeroCategorie = value
                    _Changement = True
                End If
            End Set
        End Property

        Private _Nom As String
        Public Property Nom() As String
            Get
                Return _Nom
            End Get
            Set(ByVal value As String)
                If value.Length > 40 Then
                    value = value.Substring(0, 40)
                End If
                If Me._Nom <> value Then
                    _Nom = value
                    _Changement = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' The name is stored as given, because the 40-character limit applies only through the Nom
        ''' setter. The flag starts True so that a newly added category is sent by the next
        ''' ObtenirDonnees call.
        ''' </summary>
        Public Sub New(ByVal NumeroCategorie As Integer, ByVal Nom As String)
            Me._NumeroCategorie = NumeroCategorie
            Me._Nom = Nom
            Me._Changement = True
        End Sub

        ''' <summary>
        ''' Clears the flag and returns the "$C" record with the category number and quoted name.
        ''' </summary>
        Public Function ObtenirDonnees() As String
            Me._Changement = False
            Return "$C," & CStr(Me._NumeroCategorie) & ",""" & Me._Nom & """" & vbCrLf
        End Function

    End Class

    ''' <summary>
    ''' One competitor. _NumeroUnique is fixed at construction and identifies the competitor in
    ''' every record. Four separate flags drive four records: Changement for the identity fields
    ''' ("$A" and "$COMP"), ChangementClassementTourTempsTotal for "$G",
    ''' ChangementClassementMeilleurTemps for "$H" and ChangementPassage for "$J".
    ''' </summary>
    Private Class Concurrent

        Private _NumeroUnique As String

        Private _Numero As String
        Public Property Numero() As String
            Get
                Return _Numero
            End Get
            Set(ByVal value As String)
                ' The race number is text limited to 5 characters and, like the other text fields,
                ' is truncated before it is compared.
                If value.Length > 5 Then
                    value = value.Substring(0, 5)
                End If
                If Me._Numero <> value Then
                    Me._Numero = value
                    _Changement = True
                End If
            End Set
        End Property

        Private _Transpondeur As Integer
        Public Property Transpondeur() As Integer
            Get
                Return _Transpondeur
            End Get
            Set(ByVal value As Integer)
                If _Transpondeur <> value Then
                    _Changement = True
                    _Transpondeur = value
                End If
            End Set
        End Property

        Private _Prenom As String
        Public Property Prenom() As String
            Get
                Return _Prenom
            End Get
            Set(ByVal value As String)
                If value.Length > 9 Then
                    value = value.Substring(0, 9)
                End If
                If Me._Prenom <> value Then
                    _Prenom = value
                    _Changement = True
                End If
            End Set
        End Property

        Private _Nom As String
        Public Property Nom() As String
            Get
                Return _Nom
            End Get
            Set(ByVal value As String)
                If value.Length > 30 Then
                    value = value.Substring(0, 30)
                End If
                If Me._Nom <> value Then
                    _Nom = value
                    _Changement = True
                End If
            End Set
        End Property

        Private _Nationalite As String
        Public Property Nationalite() As String
            Get
                Return _Nationalite
            End Get
            Set(ByVal value As String)
                If value.Length > 50 Then
                    value = value.Substring(0, 50)
                End If
                If Me._Nationalite <> value Then
                    _Nationalite = value
                    _Changement = True
                End If
            End Set
        End Property

        Private _NumeroCategorie As Integer
        Public Property NumeroCategorie() As Integer
            Get
                Return _NumeroCategorie
            End Get
            Set(ByVal value As Integer)
                If _NumeroCategorie <> value Then
                    Me._Changement = True
                    _NumeroCategorie = value
                End If
            End Set
        End Property

        Private _ChampPerso As String
        Public Property ChampPerso() As String
            Get
                Return _ChampPerso
            End Get
            Set(ByVal value As String)
                If value.Length > 50 Then
                    value = value.Substring(0, 50)
                End If
                If Me._ChampPerso <> value Then
                    Me._ChampPerso = value
                    Me._Changement = True
                End If
            End Set
        End Property

        Private _Changement As Boolean
        Public ReadOnly Property Changement() As Boolean
            Get
                Return _Changement
            End Get
        End Property

        ''' <summary>
        ''' A plain field with no change flag; the comparer uses it only to break ties in both
        ''' rankings.
        ''' </summary>
        Public PositionDepart As Integer

        Private _PositionClassementTourTempsTotal As Integer
        ''' <summary>
        ''' Written by CalculerClassement after each sort. The ranking flag is raised only when the
        ''' position really moves.
        ''' </summary>
        Public Property PositionClassementTourTempsTotal() As Integer
            Get
                Return Me._PositionClassementTourTempsTotal
            End Get
            Set(ByVal value As Integer)
                If Me._PositionClassementTourTempsTotal <> value Then
                    Me._PositionClassementTourTempsTotal = value
                    Me._ChangementClassementTourTempsTotal = True
                End If
            End Set
        End Property

        Private _Tour As Integer
        Public Property Tour() As Integer
            Get
                Return _Tour
            End Get
            Set(ByVal value As Integer)
                If _Tour <> value Then
                    _Tour = value
                    _ChangementClassementTourTempsTotal = True
                End If
            End Set
        End Property

        Private _TempsTotal As TimeSpan
        Public Property TempsTotal() As TimeSpan
            Get
                Return _TempsTotal
            End Get
            Set(ByVal value As TimeSpan)
                ' The total time appears in both the overall ranking record and the passage
                ' record, so a change raises both flags.
                If _TempsTotal <> value Then
                    _TempsTotal = value
                    _ChangementClassementTourTempsTotal = True
                    _ChangementPassage = True
                End If
            End Set
        End Property

        Private _ChangementClassementTourTempsTotal As Boolean
        Public ReadOnly Property ChangementClassementTourTempsTotal() As Boolean
            Get
                Return _ChangementClassementTourTempsTotal
            End Get
        End Property

        Private _PositionClassementMeilleurTemps As Integer
        Public Property PositionClassementMeilleurTemps() As Integer
            Get
                Return _PositionClassementMeilleurTemps
            End Get
            Set(ByVal value As Integer)
                If _PositionClassementMeilleurTemps <> value Then
                    _PositionClassementMeilleurTemps = value
                    _ChangementClassementMeilleurTemps = True
                End If
            End Set
        End Property

        Private _TourMeilleurTemps As Integer
        Public Property TourMeilleurTemps() As Integer
            Get
                Return _TourMeilleurTemps
            End Get
            Set(ByVal value As Integer)
                If _TourMeilleurTemps <> value Then
                    _TourMeilleurTemps = value
                    _ChangementClassementMeilleurTemps = True
                End If
            End Set
        End Property

        Private _MeilleurTemps As TimeSpan
        Public Property MeilleurTemps() As TimeSpan
            Get
                Return _MeilleurTemps
            End Get
            Set(ByVal value As TimeSpan)
                If _MeilleurTemps <> value Then
                    _MeilleurTemps = value
                    _ChangementClassementMeilleurTemps = True
                End If
            End Set
        End Property

        Private _ChangementClassementMeilleurTemps As Boolean
        Public ReadOnly Property ChangementClassementMeilleurTemps() As Boolean
            Get
                Return _ChangementClassementMeilleurTemps
            End Get
        End Property

        Private _TempsTour As TimeSpan
        Public Property TempsTour() As TimeSpan
            Get
                Return _TempsTour
            End Get
            Set(ByVal value As TimeSpan)
                If _TempsTour <> value Then
                    _TempsTour = value
                    _ChangementPassage = True
                End If
            End Set
        End Property

        Private _ChangementPassage As Boolean
        Public ReadOnly Property ChangementPassage() As Boolean
            Get
                Return _ChangementPassage
            End Get
        End Property

        ''' <summary>
        ''' TimeSpan.MaxValue for the total time and the best time means no time yet. Such a
        ''' competitor sorts after anyone with a time, and its ranking record has empty lap and time
        ''' fields. A lap time of TimeSpan.Zero means no passage yet.
        ''' </summary>
        Public Sub New(ByVal NumeroUnique As String)

            Me._NumeroUnique = NumeroUnique

            Me._Numero = ""
            Me._Transpondeur = 0
            Me._Prenom = ""
            Me._Nom = ""
            Me._Nationalite = ""
            Me._NumeroCategorie = 0
            Me._ChampPerso = ""

            Me._Changement = False

            Me.PositionDepart = 0

            Me._PositionClassementTourTempsTotal = 0
            Me._Tour = 0
            Me._TempsTotal = TimeSpan.MaxValue
            Me._ChangementClassementTourTempsTotal = False

            Me._PositionClassementMeilleurTemps = 0
            Me._TourMeilleurTemps = 0
            Me._MeilleurTemps = TimeSpan.MaxValue
            Me._ChangementClassementMeilleurTemps = False

            Me._TempsTour = TimeSpan.Zero
            Me._ChangementPassage = False

        End Sub

        ''' <summary>
        ''' Clears the identity flag and returns two records: "$A", with the transponder, and
        ''' "$COMP", with the custom field. Numbers are left unquoted and texts are quoted.
        ''' </summary>
        Public Function ObtenirDonnees() As String
            Me._Changement = False
            Return "$A,""" & Me._NumeroUnique & """,""" & Me.Numero & """," & Me.Transpondeur.ToString & ",""" & Me.Prenom & """,""" & Me.Nom & """,""" & Me.Nationalite & """," & Me.NumeroCategorie.ToString & vbCrLf & _
                   "$COMP,""" & Me._NumeroUnique & """,""" & Me.Numero & """," & Me.NumeroCategorie.ToString & ",""" & Me.Prenom & """,""" & Me.Nom & """,""" & Me.Nationalite & """,""" & Me.ChampPerso & """" & vbCrLf
        End Function

        Public Function ObtenirDonneesClassementTourTempsTotal() As String
            Dim Tour As String
            Dim TempsTotal As String

            Me._ChangementClassementTourTempsTotal = False

            ' Without a total time, the position is still sent but the lap and time fields are
            ' empty. For example, position 3, lap 7 and 00:12:34.567 give
            ' $G,3,"<id>",7,"00:12:34.567".
            If Me._TempsTotal <> TimeSpan.MaxValue Then
                Tour = Me.Tour.ToString
                TempsTotal = String.Format("{0:D2}:{1:D2}:{2:D2}.{3:D3}", Me._TempsTotal.Hours, Me._TempsTotal.Minutes, Me._TempsTotal.Seconds, Me._TempsTotal.Milliseconds)
            Else
                Tour = ""
                TempsTotal = ""
            End If

            Return "$G," & Me.PositionClassementTourTempsTotal & ",""" & Me._NumeroUnique & """," & Tour & ",""" & TempsTotal & """" & vbCrLf

        End Function

        ''' <summary>
        ''' Same layout as the "$G" record, tagged "$H", but built from the best lap time, the lap
        ''' it was set on and the best-time position.
        ''' </summary>
        Public Function ObtenirDonneesClassementMeilleurTemps() As String
            Dim Tour As String
            Dim MeilleurTemps As String

            Me._ChangementClassementMeilleurTemps = False

            If Me._MeilleurTemps <> TimeSpan.MaxValue Then
                Tour = Me.TourMeilleurTemps.ToString
                MeilleurTemps = String.Format("{0:D2}:{1:D2}:{2:D2}.{3:D3}", Me._MeilleurTemps.Hours, Me._MeilleurTemps.Minutes, Me._MeilleurTemps.Seconds, Me._MeilleurTemps.Milliseconds)
            Else
                Tour = ""
                MeilleurTemps = ""
            End If

            Return "$H," & Me.PositionClassementMeilleurTemps & ",""" & Me._NumeroUnique & """," & Tour & ",""" & MeilleurTemps & """" & vbCrLf

        End Function

        ''' <summary>
        ''' The flag is cleared even when no record is produced. While TempsTour is Zero the result
        ''' is the empty text, so appending it adds nothing.
        ''' </summary>
        Public Function ObtenirDonneesPassage() As String
            Me._ChangementPassage = False
            If Me._TempsTour <> TimeSpan.Zero Then
                Return "$J,""" & _NumeroUnique & """,""" & _
                String.Format("{0:D2}:{1:D2}:{2:D2}.{3:D3}", Me._TempsTour.Hours, Me._TempsTour.Minutes, Me._TempsTour.Seconds, Me._TempsTour.Milliseconds) & _
                """,""" & _
                String.Format("{0:D2}:{1:D2}:{2:D2}.{3:D3}", Me._TempsTotal.Hours, Me._TempsTotal.Minutes, Me._TempsTotal.Seconds, Me._TempsTotal.Milliseconds) & _
                """" & vbCrLf
            End If
            Return ""
        End Function

    End Class

    ''' <summary>
    ''' Orders competitors for one of two rankings, chosen at construction. CalculerClassement uses
    ''' one instance of each.
    ''' </summary>
    Private Class ConcurrentComparer
        Implements IComparer(Of Concurrent)

        Public Enum EnumTypeClassement
            MeilleurTemps
            TourTempsTotal
        End Enum

        Private _TypeClassement As EnumTypeClassement

        Public Sub New(ByVal TypeClassement As EnumTypeClassement)
            Me._TypeClassement = TypeClassement
        End Sub

        Public Function Compare(ByVal x As Concurrent, ByVal y As Concurrent) As Integer Implements System.Collections.Generic.IComparer(Of Concurrent).Compare

            ' Best-time ranking: the lower best time comes first, then the earlier lap on which it
            ' was set, then the lower start position.
            If Me._TypeClassement = EnumTypeClassement.MeilleurTemps Then
                If x.MeilleurTemps < y.MeilleurTemps Then Return -1
                If x.MeilleurTemps > y.MeilleurTemps Then Return 1
                If x.TourMeilleurTemps < y.TourMeilleurTemps Then Return -1
                If x.TourMeilleurTemps > y.TourMeilleurTemps Then Return 1
                If x.PositionDepart < y.PositionDepart Then Return -1
                If x.PositionDepart > y.PositionDepart Then Return 1
                Return 0
            Else
                ' Overall ranking: more laps come first, then the lower total time, then the lower
                ' start position. For example, A with 10 laps in 00:15:00, B with 10 laps in
                ' 00:14:50 and C with 11 laps in 00:16:00 rank C, B, A.
                If x.Tour > y.Tour Then Return -1
                If x.Tour < y.Tour Then Return 1
                If x.TempsTotal < y.TempsTotal Then Return -1
                If x.TempsTotal > y.TempsTotal Then Return 1
                If x.PositionDepart < y.PositionDepart Then Return -1
                If x.PositionDepart > y.PositionDepart Then Return 1
                Return 0
            End If

        End Function

    End Class
#End Region

    ''' <summary>
    ''' Used only to build the identifier given to each new competitor.
    ''' </summary>
    Private _Aleatoire As System.Random
    ''' <summary>
    ''' When True, the next ObtenirDonnees call adds the "$I" record; it is set by Initialisation or
    ''' by a new-client call and cleared at the end of every ObtenirDonnees call.
    ''' </summary>
    Private _Initialisation As Boolean = False
    ''' <summary>
    ''' When True, the next ObtenirDonnees call sends every race, circuit, category, identity and
    ''' ranking record whatever the change flags say; it is cleared at the end of that call.
    ''' </summary>
    Private _Rafraichir As Boolean = False
    Private _TempsCourse As TempsCourse
    Private _Course As Course
    Private _Circuit As Circuit
    ''' <summary>
    ''' Competitors keyed by the caller's Guid; each value carries its own generated identifier,
    ''' which is what appears in the records.
    ''' </summary>
    Private _Concurrents As Generic.Dictionary(Of Guid, Concurrent)
    ''' <summary>
    ''' The index in this list plus one is the category number. Entries are only ever added, so
    ''' numbers stay stable until Initialisation clears the list.
    ''' </summary>
    Private _Categorie As Generic.List(Of Categorie)
    Private _CourseEnCours As Boolean = False
    Public ReadOnly Property NumeroCourseEnCours() As Integer
        Get
            Return Me._Course.Numero
        End Get
    End Property
    ''' <summary>
    ''' Gates every record except "$I" in ObtenirDonnees, and also the local clock advance in the
    ''' two-argument DonneesTempsCourse.
    ''' </summary>
    Public Property CourseEnCours() As Boolean
        Get
            Return Me._CourseEnCours
        End Get
        Set(ByVal value As Boolean)
            _CourseEnCours = value
        End Set
    End Property

    Public Sub New()
        Me._Aleatoire = New System.Random
        Me._TempsCourse = New TempsCourse
        Me._Course = New Course
        Me._Circuit = New Circuit
        Me._Concurrents = New Generic.Dictionary(Of Guid, Concurrent)
        Me._Categorie = New Generic.List(Of Categorie)

    End Sub

    ''' <summary>
    ''' Builds an 8-character identifier, each character drawn from 36 symbols: values 0 to 9 give
    ''' digits, and 10 to 35 give the letters A to Z, so 10 gives "A" and 35 gives "Z".
    ''' </summary>
    Private Function ObtenirNumeroAleatoire() As String
        Dim Caractere As Integer
        Dim Retour As New StringBuilder
        For i As Integer = 1 To 8
            Caractere = Me._Aleatoire.Next(0, 36)
            If Caractere < 10 Then
                Retour.Append(Caractere.ToString)
            Else
                Retour.Append(Convert.ToChar(Asc("A") + (Caractere - 10)))
            End If
        Next
        Return Retour.ToString
    End Function

    ''' <summary>
    ''' Stops the race, replaces the clock, race and circuit with fresh objects whose flags are
    ''' clear, and empties the competitors and categories. The next output then starts with "$I".
    ''' </summary>
    Public Sub Initialisation()
        _Initialisation = True
        _CourseEnCours = False
        _TempsCourse = New TempsCourse
        _Course = New Course
        _Circuit = New Circuit
        _Concurrents.Clear()
        _Categorie.Clear()
    End Sub

    ''' <summary>
    ''' Only schedules a full resend for the next ObtenirDonnees call. Passage records are not part
    ''' of it; they are forced only by a new-client call.
    ''' </summary>
    Public Sub Rafraichir()
        _Rafraichir = True
    End Sub

    ''' <summary>
    ''' Toutes les valeurs du temps de course sont transmise dasn les arguments
    ''' </summary>
    ''' <param name="TourRestant">Arg 2 Tours restant éventuel sous forme de texte</param>
    ''' <param name="TempsRestant">Arg 3 Temps restant éventuel</param>
    ''' <param name="HeureJour">Arg 4 Heure du jour</param>
    ''' <param name="TempsEcoule">Arg 5 Temps d'écoulement de la course éventuel</param>
    ''' <param name="Drapeau">Arg 6 Drapeau</param>
    Public Sub DonneesTempsCourse(ByVal TourRestant As String, ByVal TempsRestant As TimeSpan, ByVal HeureJour As TimeSpan, ByVal TempsEcoule As TimeSpan, ByVal Drapeau As EnumDrapeau)
        ' A full update overwrites every clock field. The flag is set through the property so that
        ' its text follows.
        Me._TempsCourse.TourRestant = TourRestant
        Me._TempsCourse.TempsRestant = TempsRestant
        Me._TempsCourse.HeureJour = HeureJour
        Me._TempsCourse.TempsEcoule = TempsEcoule
        Me._TempsCourse.Drapeau = Drapeau
    End Sub

    ''' <summary>
    ''' Seules les valeurs de l'heure du jour et du temps d'écoulement de la course sont mise à jour
    ''' Dans ce cas on synchronise avec le temps local pour simuler l'écoulement du temps et on diminue
    ''' le temps restant du même temps local
    ''' </summary>
    ''' <param name="HeureJour">Valeur de l'heure du jour</param>
    ''' <param name="TempsSynchro">Méthode de synchro : on envoi le temps synchro depuis la dernière synchro ou TimeSpan.Zero pour ne pas faire de synchro</param>
    Public Sub DonneesTempsCourse(ByVal HeureJour As TimeSpan, ByVal TempsSynchro As TimeSpan)

        ' Between full updates the clock is advanced locally, and only while the race is running.
        ' For example, a remaining time of 00:10:00 and a sync of 00:00:02 gives 00:09:58.
        ' MinValue means the time is not known, so it is left as is. The remaining time never goes
        ' below zero.
        If Me._CourseEnCours = True Then
            If Me._TempsCourse.TempsEcoule <> TimeSpan.MinValue Then Me._TempsCourse.TempsEcoule = Me._TempsCourse.TempsEcoule.Add(TempsSynchro)
            If Me._TempsCourse.TempsRestant <> TimeSpan.MinValue Then
                Me._TempsCourse.TempsRestant = Me._TempsCourse.TempsRestant.Subtract(TempsSynchro)
                If Me._TempsCourse.TempsRestant < TimeSpan.Zero Then Me._TempsCourse.TempsRestant = TimeSpan.Zero
            End If
        End If

        ' The time of day is updated even when the race is not running.
        Me._TempsCourse.HeureJour = HeureJour

    End Sub

    ''' <summary>
    ''' Because the setters flag only real changes, calling this again with the same values adds
    ''' nothing to the next output.
    ''' </summary>
    Public Sub DonneesCourse(ByVal Numero As Integer, ByVal Nom As String)
        Me._Course.Numero = Numero
        Me._Course.Nom = Nom
    End Sub

    Public Sub DonneesCircuit(ByVal Nom As String, ByVal Distance As String)
        Me._Circuit.Nom = Nom
        Me._Circuit.Distance = Distance
    End Sub

    Public Sub DonneesConcurrent(ByVal Id As Guid, ByVal Numero As String, ByVal Transpondeur As Integer, ByVal Prenom As String, _
                                 ByVal Nom As String, ByVal Nationalite As String, ByVal Categorie As String, ByVal ChampPerso As String)

        If Not Me._Concurrents.ContainsKey(Id) Then
            ' A competitor seen for the first time gets a new generated identifier. Its identity
            ' flag starts False and is raised below only by values that differ from the empty
            ' defaults, so a competitor given only empty text and zeros sends no "$A" record until
            ' a refresh.
            Me._Concurrents.Add(Id, New Concurrent(ObtenirNumeroAleatoire))
        End If

        Me._Concurrents(Id).Numero = Numero
        Me._Concurrents(Id).Transpondeur = Transpondeur
        Me._Concurrents(Id).Prenom = Prenom
        Me._Concurrents(Id).Nom = Nom
        Me._Concurrents(Id).Nationalite = Nationalite
        Me._Concurrents(Id).ChampPerso = ChampPerso

        'Déterminer si l'identifiant de catégorie de ce concurrent existe déjà
        'et le créer dans la liste le cas échéant
        Dim NumeroCategorie As Integer = 0
        ' The lookup matches the exact name. For example, with categories "Pro" and "Junior",
        ' "Junior" gives 2, while an unknown "Veteran" is added as number 3 and flagged for
        ' sending.
        For i As Integer = 0 To Me._Categorie.Count - 1
            If Me._Categorie(i).Nom = Categorie Then
                NumeroCategorie = i + 1
                Exit For
            End If
        Next
        If NumeroCategorie = 0 Then
            NumeroCategorie = Me._Categorie.Count + 1
            Me._Categorie.Add(New Categorie(NumeroCategorie, Categorie))
        End If
        Me._Concurrents(Id).NumeroCategorie = NumeroCategorie

    End Sub

    Public Sub DonneesClassement(ByVal Id As Guid, ByVal Tour As Integer, ByVal TempsTotal As TimeSpan, _
                                 ByVal TourMeilleurTemps As Integer, ByVal MeilleurTemps As TimeSpan, ByVal PositionDepart As Integer)
        ' Data for an unknown Id is ignored, so DonneesConcurrent must have registered the
        ' competitor first.
        If Me._Concurrents.ContainsKey(Id) = True Then
            Me._Concurrents(Id).Tour = Tour
            Me._Concurrents(Id).TempsTotal = TempsTotal
            Me._Concurrents(Id).TourMeilleurTemps = TourMeilleurTemps
            Me._Concurrents(Id).MeilleurTemps = MeilleurTemps
            ' The start position raises no flag, so on its own it changes output only by shifting
            ' positions at the next reranking.
            Me._Concurrents(Id).PositionDepart = PositionDepart
        End If
    End Sub

    Public Sub DonneesPassage(ByVal Id As Guid, ByVal TempsTour As TimeSpan, ByVal TempsTotal As TimeSpan)
        If Me._Concurrents.ContainsKey(Id) = True Then
            Me._Concurrents(Id).TempsTour = TempsTour
            ' Setting the total time here also raises the overall ranking flag, so a passage can
            ' produce both a "$J" and a "$G" record.
            Me._Concurrents(Id).TempsTotal = TempsTotal
        End If
    End Sub

    ''' <summary>
    ''' Retourne le texte pour l'affichage du temps de course
    ''' </summary>
    Public Function ObtenirDonneesTempsCourse() As String
        Return Me._TempsCourse.ObtenirDonnees
    End Function

    ''' <summary>
    ''' A normal call reranks first and then sends pending changes. A new-client call skips the
    ''' reranking and instead forces "$I", a full resend and every passage record. Because the flags
    ''' are shared, a new-client call also clears a refresh or initialisation that was pending for
    ''' everyone.
    ''' </summary>
    Public Function ObtenirDonnees(Optional ByVal NouveauClient As Boolean = False) As String

        Dim Retour As New StringBuilder

        If NouveauClient = False Then
            Me.CalculerClassement()
        Else
            Me._Initialisation = True
            Me._Rafraichir = True
        End If

        If _Initialisation Then
            ' Carries the current local time and the date, with the month abbreviation taken from
            ' the invariant culture. It is sent whether or not a race is running.
            Retour.Append("$I,""" & Date.Now.ToString("HH:mm:ss.fff") & """,""" & Date.Now.ToString("dd MMM yy", Globalization.CultureInfo.InvariantCulture) & """" & vbCrLf)
        End If

        ' While no race is running, only "$I" can be sent. The change flags stay set for later,
        ' but a pending refresh is still cleared below.
        If _CourseEnCours Then

            If _Rafraichir OrElse _Course.Changement Then
                Retour.Append(Me._Course.ObtenirDonnees())
            End If

            If _Rafraichir OrElse _Circuit.Changement Then
                Retour.Append(Me._Circuit.ObtenirDonnees())
            End If

            For i As Integer = 0 To Me._Categorie.Count - 1
                If _Rafraichir OrElse _Categorie(i).Changement Then
                    Retour.Append(Me._Categorie(i).ObtenirDonnees())
                End If
            Next

            Dim Concurrent As Concurrent
            ' For each competitor the records come in a fixed order: identity, passage, overall
            ' ranking, best-time ranking.
            For Each Concurrent In Me._Concurrents.Values()
                If _Rafraichir OrElse Concurrent.Changement Then
                    Retour.Append(Concurrent.ObtenirDonnees)
                End If
                If NouveauClient OrElse Concurrent.ChangementPassage Then
                    Retour.Append(Concurrent.ObtenirDonneesPassage)
                End If
                If _Rafraichir OrElse Concurrent.ChangementClassementTourTempsTotal Then
                    Retour.Append(Concurrent.ObtenirDonneesClassementTourTempsTotal)
                End If
                If _Rafraichir OrElse Concurrent.ChangementClassementMeilleurTemps Then
                    Retour.Append(Concurrent.ObtenirDonneesClassementMeilleurTemps)
                End If
            Next

        End If

        ' Both one-shot requests are cleared after every call, whatever was sent.
        _Initialisation = False
        _Rafraichir = False

        Return Retour.ToString()

    End Function

    ''' <summary>
    ''' Works on a copy of the competitor list, sorting it twice. After each sort the positions 1 to
    ''' n are handed out in list order, so competitors that compare equal still get distinct
    ''' consecutive positions. The position setters raise ranking flags only for competitors whose
    ''' position moves. With no competitors, nothing is done.
    ''' </summary>
    Private Sub CalculerClassement()
        Dim Concurrents As List(Of Concurrent) = Me._Concurrents.Values.ToList

        If Concurrents.Count <> 0 Then

            Dim Comparateur As ConcurrentComparer
            Dim i As Integer
            Dim position As Integer

            position = 1
            Comparateur = New ConcurrentComparer(ConcurrentComparer.EnumTypeClassement.MeilleurTemps)
            Concurrents.Sort(Comparateur)
            For i = 0 To Concurrents.Count - 1
                Concurrents(i).PositionClassementMeilleurTemps = position
                position += 1
            Next

            position = 1
            Comparateur = New ConcurrentComparer(ConcurrentComparer.EnumTypeClassement.TourTempsTotal)
            Concurrents.Sort(Comparateur)
            For i = 0 To Concurrents.Count - 1
                Concurrents(i).PositionClassementTourTempsTotal = position
                position += 1
            Next

        End If

    End Sub

End Class
