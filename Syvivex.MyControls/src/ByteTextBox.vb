Imports System.Text
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Syvivex.MyFunctions

Public Class ByteTextBox
    Inherits TextBox

#Region "Déclaration des variables, propriétés"

    Private _Valeur() As Byte 'Contient la valeur numérique entrée par l'utilisateur
    Private _Index As Integer 'Position de l'octet en cours dans le tableau _Valeur
    Private _Nombre As Integer 'Valeur numérique de l'octet modifié en cours 
    Private _TailleOctet As SizeF 'Taille en pixels de l'affichage d'un octet
    Private _ResetNombreSaisie As Boolean 'Met à zéro avant la saisie d'un nombre si c'est le premier caractère
    Private _OctetsParLigne As Integer 'Nombre d'octets par ligne, mais est traité comme l'équivalent tabulations
    Private _TotalOctets As Integer 'Nombre d'octets à afficher
    Private _TaillePolice As Single 'Taille en points de la police de l'affichage
    Private _LectureSeule As Boolean 'ReadOnly redéfini pour insensibiliser à la souris

    'But : Importe ou exporte le nombre d'octets par ligne
    Public Property OctetsParLigne() As Integer
        Get
            Return _OctetsParLigne
        End Get
        Set(ByVal value As Integer)
            _OctetsParLigne = value
            MesurerLargeurCaracteres()
            AfficherTexte()
        End Set
    End Property

    'But : Importe ou exporte le nombre total d'octets à traiter
    Public Property TotalOctets() As Integer
        Get
            Return _TotalOctets
        End Get
        Set(ByVal value As Integer)
            _TotalOctets = value
            ' The index is reset so it can never point past a smaller buffer.
            _Index = 0
            If _TotalOctets = 0 Then
                _Valeur = Nothing
            Else
                ' Existing bytes are kept up to the new size, and any added bytes start at zero.
                ReDim Preserve _Valeur(_TotalOctets - 1)
            End If
            ' Without bytes per line the minimum width follows the byte count.
            If _OctetsParLigne = 0 Then MesurerLargeurCaracteres()
            AfficherTexte()
        End Set
    End Property

    'But : Importe ou exporte le tableau de valeur à traiter
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Value() As Byte()
        Get
            'Retourne une copie du tableau pour éviter qu'il ne soit modifié par erreur
            If _TotalOctets = 0 Then
                Return Nothing
            Else
                Dim Copie(_TotalOctets - 1) As Byte
                ' Only the first _TotalOctets bytes are copied, and changes to the copy do not
                ' reach the control.
                System.Array.Copy(_Valeur, Copie, Copie.Length)
                Return Copie
            End If
        End Get
        Set(ByVal value As Byte())
            ' The caller's array is kept as the buffer itself. Later changes by the caller alter
            ' the bytes without refreshing the display.
            _Valeur = value
            _Index = 0
            If Not _Valeur Is Nothing Then
                _TotalOctets = _Valeur.Length
            Else
                _TotalOctets = 0
            End If
            If _OctetsParLigne = 0 Then MesurerLargeurCaracteres()
            AfficherTexte()
        End Set
    End Property

    'But : Import ou export la valeur textuelle à afficher
    <Browsable(False)> _
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            _Index = 0
            If value <> "" Then
                Dim Octets() As String = value.Split(New String() {"-", " ", vbCrLf}, StringSplitOptions.None)
                If Octets.Length <> 0 Then
                    Dim b As Byte, i As Integer
                    ReDim _Valeur(Octets.Length - 1)
                    _TotalOctets = _Valeur.Length
                    For i = 0 To Octets.Length - 1
                        ' An unparsable token leaves b at 0, and an empty token from doubled
                        ' separators also becomes a zero byte. The token count, not the input
                        ' length, sets the buffer size.
                        Byte.TryParse(Octets(i), NumberStyles.HexNumber, CultureInfo.InvariantCulture, b)
                        _Valeur(i) = b
                    Next
                Else
                    _Valeur = Nothing
                    _TotalOctets = 0
                End If
            Else
                _Valeur = Nothing
                _TotalOctets = 0
            End If
            If _OctetsParLigne = 0 Then MesurerLargeurCaracteres()
            AfficherTexte()
        End Set
    End Property

    'But : importe ou exporte la taille de l'affichage
    Public Property TaillePolice() As Single
        Get
            Return _TaillePolice
        End Get
        Set(ByVal value As Single)
            _TaillePolice = value
            ' A fixed-pitch family is forced so every "00 " has the same measured width. Cursor
            ' placement and MinimumSize both rely on that width.
            MyBase.Font = New Font(FontFamily.GenericMonospace, _TaillePolice, FontStyle.Regular)
            MesurerLargeurCaracteres()
            AfficherTexte()
        End Set
    End Property

    'But : Masquage de la propriété Font de la base
    <Browsable(False)> _
    Public Overrides Property Font() As Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal value As Font)
            'Ne fait rien
        End Set
    End Property

    'But : Masquage de la propriété Cursor de la base
    <Browsable(False)> _
    Public Overrides Property Cursor() As Cursor
        Get
            ' The pointer always shows the default cursor, whatever was set.
            Return Cursors.Default
        End Get
        Set(ByVal value As Cursor)
            'Ne fait rien
        End Set
    End Property

    'But : Rend insensible aux clics de la souris
    Public Overloads Property [ReadOnly]() As Boolean
        Get
            Return _LectureSeule
        End Get
        Set(ByVal value As Boolean)
            ' The base control stays editable so key and mouse events still reach the handlers
            ' here. Edits are blocked only by checks on _LectureSeule.
            MyBase.ReadOnly = False
            _LectureSeule = value
        End Set
    End Property

#End Region

    'But : Créer un objet pour entrer des octets sous forme hexadécimale
    Public Sub New()
        MyBase.Cursor = Cursors.Default
        _Valeur = Nothing
        _Index = 0
        _Nombre = 0
        _TotalOctets = 0
        _OctetsParLigne = 0
        _ResetNombreSaisie = False
        _LectureSeule = False
        ' Setting the size also sets the font and measures the byte width before anything is
        ' displayed.
        TaillePolice = 10
    End Sub

    'But : Remet tous les octets à zéro
    Public Sub RemiseZero()
        'Met à zéro les données
        If _TotalOctets <> 0 Then
            Dim i As Integer
            For i = 0 To _Valeur.Length - 1
                _Valeur(i) = 0
            Next
        End If

        'Affiche le texte
        AfficherTexte()
    End Sub

#Region "Sous-Programmes internes"

    'But : Met à jour la valeur en fonction du caractère sélectionné
    Private Sub CalculerValeur()
        If _TotalOctets <> 0 Then
            'Met à jour le tampon de données
            _Valeur(_Index) = _Nombre

            'Affiche le texte
            AfficherTexte()
        End If
    End Sub

    'But : Affiche le texte en fonction de la valeur
    Private Sub AfficherTexte()
        If _TotalOctets <> 0 Then
            'Règle l'affichage
            Dim Texte As New StringBuilder(BitConverter.ToString(_Valeur))
            Texte.Replace("-"c, " "c)

            'Passage à la ligne
            If _OctetsParLigne <> 0 Then
                Dim NbrCaracteres As Integer = _OctetsParLigne * 3
                Dim i As Integer
                ' Each replacement turns a single space into two characters, so the counter is
                ' bumped by one more than the step. With 4 bytes per line the breaks go at 11,
                ' then 24, then 37. The end bound is read once, so it counts the characters that
                ' the replacements add.
                For i = NbrCaracteres - 1 To Texte.Length - 1 + (_TotalOctets - 1) \ _OctetsParLigne Step NbrCaracteres
                    Texte.Replace(" ", vbCrLf, i, 1)
                    i += 1
                Next
            End If

            'Affiche l'octet sélectionné
            MyBase.Text = Texte.ToString

        Else
            'Affiche la valeur vide
            MyBase.Text = ""
        End If

        'Sélectionne l'octet à la prochaine saisie
        SelectionnerChamps()
    End Sub

    'But : Mesure la largeur en pixels de l'affichage
    Private Sub MesurerLargeurCaracteres()
        Dim Graphique As Graphics = Me.CreateGraphics
        Graphique.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        Dim FormatString As New StringFormat(StringFormat.GenericTypographic)
        FormatString.FormatFlags = StringFormatFlags.MeasureTrailingSpaces
        _TailleOctet = Graphique.MeasureString("00 ", Font, Me.Width, FormatString)
        Dim Largeur As Integer
        If Multiline = False Then
            Largeur = 0
        Else
            Largeur = Windows.Forms.SystemInformation.VerticalScrollBarWidth + 3
        End If
        If _OctetsParLigne <> 0 Then
            ' The text area needs room for a full line of bytes plus the scroll bar allowance. For
            ' example, 8 bytes at 20.5 px with no scroll bar gives 164 px.
            Largeur = Math.Ceiling(_TailleOctet.Width * _OctetsParLigne + Largeur)
        Else
            Largeur = Math.Ceiling(_TailleOctet.Width * _TotalOctets + Largeur)
        End If
        MinimumSize = New Size(Largeur, 0)
        Graphique.Dispose()
        FormatString.Dispose()
    End Sub

    'But : Sélectionne ou efface la sélection du caractère en cours
    Private Sub SelectionnerChamps()
        If _TotalOctets <> 0 Then
            'Sécurité
            If _Index < 0 Then
                ' Out-of-range indexes wrap around. Moving left from the first byte goes to the
                ' last one, and moving past the last byte goes back to the first. Moving up from
                ' the first line lands on the last byte, not on the same column.
                _Index = _Valeur.Length - 1
            ElseIf _Index > _Valeur.Length - 1 Then
                _Index = 0
            End If

            'Met à jour le nombre entrée par l'utilisateur
            _Nombre = _Valeur(_Index)

            'Sélectionne le caractère en cours
            If _OctetsParLigne <> 0 Then
                ' Each full line ends in CrLf instead of a space, so each earlier line adds one
                ' character to the start. With 8 bytes per line, byte 9 starts at 9*3 + 1 = 28.
                Me.Select(_Index * 3 + CInt(Math.Floor(_Index / _OctetsParLigne)), 2)
            Else
                Me.Select(_Index * 3, 2)
            End If
        Else
            Me.Select(0, 0)
        End If
    End Sub

#End Region

#Region "Gestion des clics de souris"

    'But : Empêche d'utiliser le focus
    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        'Remet à zéro le nombre avant une nouvelle saisie
        _ResetNombreSaisie = True

        'Sélection du champ en cours et suppression du texte surligné
        SelectionnerChamps()
        ' Re-selecting the current byte on focus keeps the highlight on whole bytes only.
        API.HideCaret(Me.Handle)

        'Procède comme un contrôle normal
        MyBase.OnGotFocus(e)
    End Sub

    'But : Empêche d'utiliser des déplacements de souris
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        'Si le bouton est préssé, sélectionne les octets surlignés sans sélectionner l'octet en cours
        If MouseButtons <> Windows.Forms.MouseButtons.None Then
            'Sélection du champ en cours et suppression du texte surligné
            SelectionnerChamps()
            API.HideCaret(Me.Handle)
        End If

        'Procède comme un contrôle normal
        MyBase.OnMouseMove(e)
    End Sub

    'But : Empêche de surligner un octet au lieu d'en éditer un
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        If _LectureSeule = False AndAlso _TotalOctets <> 0 Then
            'Effectue le déplacement
            Dim Index As Integer = _Index, IndexColonne, IndexLigne As Integer
            IndexColonne = Math.Floor(e.X / _TailleOctet.Width)
            ' A click right of a full line stays on that line's last byte.
            If _OctetsParLigne <> 0 Then IndexColonne = Math.Min(IndexColonne, _OctetsParLigne - 1)
            ' The row comes from the character under the pointer. The column comes from X alone.
            IndexLigne = GetLineFromCharIndex(GetCharIndexFromPosition(e.Location))
            ' The column comes from the pixel width of "00 " and the row comes from the line under
            ' the pointer. This only matches the display because the font is monospaced.
            _Index = IndexColonne + IndexLigne * _OctetsParLigne

            'Sélection du champ en cours et suppression du texte surligné
            SelectionnerChamps()

            'Remet à zéro le nombre avant une nouvelle saisie
            If Index <> _Index Then
                _ResetNombreSaisie = True
            End If
        End If
        API.HideCaret(Me.Handle)

        'Procède comme un contrôle normal
        MyBase.OnMouseDown(e)
    End Sub

    'But : Empêche de surligner un octet au lieu d'en éditer un
    Protected Overrides Sub OnMouseUp(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        'Sélection du champ en cours et suppression du texte surligné
        SelectionnerChamps()
        API.HideCaret(Me.Handle)

        'Procède comme un contrôle normal
        MyBase.OnMouseUp(mevent)
    End Sub

#End Region

#Region "Gestion du clavier"

    'But : gère les raccourcis clavier pour la copie et le collage, puis la sélection des octets
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        'Si la touche "contrôle" est préssée
        If e.Control = True Then
            'Copier en cours
            If e.KeyCode = Keys.C Then
                If Me.Text <> "" Then
                    Clipboard.SetText(Me.Text, TextDataFormat.Text)
                End If

                'Saisie
            ElseIf e.KeyCode = Keys.V AndAlso Me._LectureSeule = False AndAlso Clipboard.ContainsText(TextDataFormat.Text) Then
                Dim DonneesClipBoard As String = Clipboard.GetText(TextDataFormat.Text)
                Dim DonneesClipBoardOctets() As String = DonneesClipBoard.Split(New String() {"-", " ", vbCrLf}, StringSplitOptions.None)
                ' Pasting is accepted only when the token count matches the current size, so a
                ' paste never resizes the buffer.
                If _Valeur IsNot Nothing AndAlso DonneesClipBoardOctets.Length = _Valeur.Length Then
                    Me.Text = DonneesClipBoard
                End If

            End If
        End If

        'Si La saisie est autorisée
        If Not _LectureSeule Then
            If _TotalOctets <> 0 Then
                'Si la touche rentrée par l'utilisateur est un chiffre hexadécimal
                If (e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.D9) OrElse (e.KeyCode >= Keys.NumPad0 AndAlso e.KeyCode <= Keys.NumPad9) OrElse (e.KeyCode >= Keys.A AndAlso e.KeyCode <= Keys.F) Then
                    'Laisse passer le chiffre hexadécimal
                    e.Handled = False

                Else
                    'Déplacement de l'octet en cours
                    If e.KeyCode = Keys.Up Then
                        ' Vertical moves are ignored when everything fits on one line. This also
                        ' applies when _OctetsParLigne is 0.
                        If _TotalOctets > _OctetsParLigne Then
                            _Index -= _OctetsParLigne
                            SelectionnerChamps()
                            _ResetNombreSaisie = True
                        End If
                    ElseIf e.KeyCode = Keys.Down Then
                        If _TotalOctets > _OctetsParLigne Then
                            _Index += _OctetsParLigne
                            SelectionnerChamps()
                            _ResetNombreSaisie = True
                        End If
                    ElseIf e.KeyCode = Keys.Delete Then
                        _Nombre = 0
                        CalculerValeur()
                    ElseIf e.KeyCode = Keys.Back Then
                        ' Backspace clears the current byte before moving left, unlike Delete,
                        ' which stays on the byte.
                        _Nombre = 0
                        CalculerValeur()
                        _Index -= 1
                        SelectionnerChamps()
                        _ResetNombreSaisie = True
                    ElseIf e.KeyCode = Keys.Left Then
                        _Index -= 1
                        SelectionnerChamps()
                        _ResetNombreSaisie = True
                    ElseIf e.KeyCode = Keys.Right OrElse e.KeyCode = Keys.Space Then
                        _Index += 1
                        SelectionnerChamps()
                        _ResetNombreSaisie = True
                    End If

                    ' Every non-digit key is consumed, so the base TextBox never moves its caret
                    ' or deletes characters itself.
                    e.Handled = True
                    e.SuppressKeyPress = True
                End If

            Else
                'Empêche de rentrer des données dans un tampon vide
                e.Handled = True
                e.SuppressKeyPress = True

            End If
        Else
            ' Read-only: every key is consumed, so the base TextBox never edits the text itself.
            e.Handled = True
            e.SuppressKeyPress = True
        End If

        'Procède comme un contrôle normal
        MyBase.OnKeyDown(e)
    End Sub

    'But : enregistre les valeurs numériques
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        'Si la saisie est autorisée
        If _LectureSeule = False Then
            'Si la touche rentrée par l'utilisateur est un chiffre hexadécimal
            Dim touche As Integer
            ' Lowercase a to f are upper-cased so they parse like A to F.
            e.KeyChar = Char.ToUpperInvariant(e.KeyChar)
            If Integer.TryParse(e.KeyChar, NumberStyles.HexNumber, CultureInfo.InvariantCulture, touche) Then
                'Remet à zéro la valeur avant la saisie
                If _ResetNombreSaisie Then
                    ' The first digit after a move or focus replaces the whole byte. Typing 5
                    ' gives &H05.
                    _Nombre = touche
                Else
                    ' Keeps the low digit, moves it up and appends the new one, so the byte holds
                    ' only the last two digits typed. Typing 7 on &H3A gives &HA7, and the result
                    ' stays within 0 to 255.
                    _Nombre = (_Nombre And &HF) << 4 Or touche
                End If
                _ResetNombreSaisie = False
                CalculerValeur()
            End If

            'Empêche la suppression visuelle
            e.Handled = True
        End If

        'Procède comme un contrôle normal
        MyBase.OnKeyPress(e)
    End Sub

#End Region

End Class
