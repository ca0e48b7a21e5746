' Edits a TimeSpan inside a DomainUpDown as separate numeric fields cut out of the Format string.
' InitialiserFormatChamps turns Format into a list of FormatChamps, CalculerFormatChamps loads
' each field's number and range from _Valeur, and CalculerValeur rebuilds _Valeur from the fields
' after any edit. Keys, the wheel, the spin buttons and mouse clicks only change the number of the
' field at _Index or move _Index. Each change to a number goes through CalculerValeur, which
' redraws the text, reselects the field and raises ValueChanged. AfficherTexte writes the text and
' MesurerLargeurCaracteres records character positions, so clicks can be mapped back to fields.
Option Explicit On
Option Strict On

Imports Syvivex.MyFunctions
Imports System.ComponentModel

Public Class TimeSpanControl
    Inherits DomainUpDown

#Region "PROPRIETES PUBLIC ET PRIVE"
    ''' <summary>
    ''' One editable number cut from Format. Nombre is its current value, which CalculerValeur keeps
    ''' between NombreMin and NombreMax. Taille is the count of format letters, and it sets both the
    ''' selection length and the digit range.
    ''' </summary>
    Private Class FormatChamps
        ' Format : lettre isolèe de la chaine Format (le h de hh ou le m de mm)
        ' IndexDebut : l'index de la lettre Format isolèe de la chaine Format
        Public Format As Char
        Public IndexDebut As Integer
        Public Taille As Integer
        Public Nombre As Integer
        Public NombreMin As Integer
        Public NombreMax As Integer

        Public Sub New(ByVal Format As Char, ByVal IndexDebut As Integer, ByVal Taille As Integer)
            Me.Format = Format
            Me.IndexDebut = IndexDebut
            Me.Taille = Taille
            Me.Nombre = 0
            Me.NombreMin = 0
            Me.NombreMax = 0
        End Sub

    End Class
    Private _Format As String
    ''' <summary>
    ''' Fields are stored in the order they appear in Format, and CalculerValeur relies on this
    ''' order to build the value.
    ''' </summary>
    Private _FormatChamps As New List(Of FormatChamps)
    ''' <summary>
    ''' Position in _FormatChamps of the field being edited. SelectionnerChamps wraps it when it
    ''' runs past either end, and every step, digit and Delete handler needs it to point at an
    ''' existing field.
    ''' </summary>
    Private _Index As Integer
    Private _Valeur As TimeSpan
    ''' <summary>
    ''' Right edge of each displayed character, in pixels from the start of the text. Entry i is the
    ''' width of the first i + 1 characters.
    ''' </summary>
    Private _LargeurCaracteres() As Single
    ''' <summary>
    ''' When True, the next digit typed replaces the field instead of shifting into it. It is set on
    ''' focus and whenever the current field changes.
    ''' </summary>
    Private _ResetNombreSaisie As Boolean
    ''' <summary>
    ''' The key, wheel and button handlers check this flag rather than the base ReadOnly.
    ''' </summary>
    Private _LectureSeule As Boolean
    ''' <summary>
    ''' True while the base class handles a wheel notification that OnMouseWheel has already
    ''' stepped.
    ''' </summary>
    Private _MoletteEnCours As Boolean

#End Region

#Region "VARIABLES POUR PERSONNALISER LES PROPRIETES SUR LE CONTROLE"

    ''' <summary>
    ''' Raised only by CalculerValeur when an edit changes the value. Setting Value does not raise
    ''' it.
    ''' </summary>
    Event ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' Exposes the base class's protected DoubleBuffered property publicly.
    ''' </summary>
    Public Overloads Property DoubleBuffered() As Boolean
        Get
            Return MyBase.DoubleBuffered
        End Get
        Set(ByVal value As Boolean)
            MyBase.DoubleBuffered = value
        End Set
    End Property

    ''' <summary>
    ''' The setter ignores assignments, so the False set in the constructor stays and OnKeyDown
    ''' handles the arrow keys.
    ''' </summary>
    <Browsable(False)> _
    Public Overloads Property InterceptArrowKeys() As Boolean
        Get
            Return MyBase.InterceptArrowKeys
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    <Browsable(False)> _
    Public Overloads Property Items() As DomainUpDown.DomainUpDownItemCollection
        Get
            Return MyBase.Items
        End Get
        Set(ByVal value As DomainUpDown.DomainUpDownItemCollection)
        End Set
    End Property

    ''' <summary>
    ''' Assignments are ignored. Only AfficherTexte writes the text, through MyBase.
    ''' </summary>
    <Browsable(False)> _
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' Setting Format reparses the fields, reloads their numbers from the current value, redraws
    ''' and reselects, in that order, because each step reads what the previous one built.
    ''' </summary>
    Public Property Format() As String
        Get
            Return _Format
        End Get
        Set(ByVal value As String)
            _Format = value
            InitialiserFormatChamps()
            CalculerFormatChamps()
            AfficherTexte()
            SelectionnerChamps()
        End Set
    End Property

    ''' <summary>
    ''' The base text box is always kept editable. Read-only behaviour comes only from
    ''' _LectureSeule, and in that state SelectionnerChamps selects nothing.
    ''' </summary>
    Public Overloads Property [ReadOnly]() As Boolean
        Get
            Return _LectureSeule
        End Get
        Set(ByVal value As Boolean)
            MyBase.ReadOnly = False
            _LectureSeule = value
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> _
    Public Property Value() As TimeSpan
        Get
            Return _Valeur
        End Get
        Set(ByVal value As TimeSpan)
            ' Negative spans are clamped to zero, because every field range starts at 0.
            If (value < TimeSpan.Zero) Then
                _Valeur = TimeSpan.Zero
            Else
                _Valeur = value
            End If
            CalculerFormatChamps()
            AfficherTexte()
            SelectionnerChamps()
        End Set
    End Property

#End Region

#Region "CONSTRUCTEUR ET INITIALISATION"

    ''' <summary>
    ''' The fields are set before Format because its setter parses the format and reads _Valeur. The
    ''' default format yields four fields: (h, 0, 2), (m, 5, 2), (s, 10, 2) and (f, 15, 3).
    ''' </summary>
    Public Sub New()
        MyBase.DoubleBuffered = False
        MyBase.InterceptArrowKeys = False
        Me.Controls(1).Cursor = Cursors.Default
        _Valeur = TimeSpan.Zero
        _Index = 0
        _ResetNombreSaisie = False
        _LectureSeule = False
        Me.Format = "hh : mm : ss . fff"
        ' Mouse moves over Controls(1) do not reach this control's OnMouseMove, so that child gets
        ' its own handler.
        AddHandler Me.Controls(1).MouseMove, AddressOf MouseMoveControl2
    End Sub
#End Region

#Region "INITIALIZE"

    ''' <summary>
    ''' Scans Format once and groups runs of h, m, s and f into fields. A run takes its kind from
    ''' its first letter and ends at any other character or at the end of the string, so adjacent
    ''' letters such as hhmm form one h field of size 4. A character right after a backslash is
    ''' neither counted nor treated as a separator.
    ''' </summary>
    Private Sub InitialiserFormatChamps()
        Dim FormatPrecedent As Char
        Dim TopFormatDifferent As Boolean
        Dim Taille As Integer
        Dim IndexPrecedent As Integer
        Const VIDE As Integer = -1
        IndexPrecedent = VIDE
        Taille = 0
        _FormatChamps.Clear()
        For index As Integer = 0 To _Format.Length - 1
            TopFormatDifferent = False
            If index = 0 OrElse _Format(index - 1) <> "\"c Then
                If _Format(index) = "h"c OrElse _Format(index) = "m"c OrElse _Format(index) = "s"c OrElse _Format(index) = "f"c Then
                    Taille += 1
                    If IndexPrecedent = VIDE Then
                        FormatPrecedent = _Format(index)
                        IndexPrecedent = index
                    End If
                Else
                    TopFormatDifferent = True
                End If
            End If
            ' The last character also closes an open run, so a field that ends the string is still
            ' added.
            If TopFormatDifferent OrElse index = _Format.Length - 1 Then
                If IndexPrecedent <> VIDE Then
                    _FormatChamps.Add(New FormatChamps(FormatPrecedent, IndexPrecedent, Taille))
                End If
                IndexPrecedent = VIDE
                Taille = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' An h field always holds the total hours. An m or s field holds the total only when it is the
    ''' first field; otherwise it holds the 0 to 59 component. The maximum follows Taille: hh gives
    ''' 999 \ 10 = 99, and fff gives 9999 \ 10 = 999.
    ''' </summary>
    Private Sub CalculerFormatChamps()
        For Index As Integer = 0 To _FormatChamps.Count - 1
            If _FormatChamps(Index).Format = "h"c Then
                _FormatChamps(Index).Nombre = CInt(Math.Floor(_Valeur.TotalHours))
                _FormatChamps(Index).NombreMin = 0
                _FormatChamps(Index).NombreMax = 999 \ CInt(10 ^ (3 - _FormatChamps(Index).Taille))
            ElseIf _FormatChamps(Index).Format = "m"c Then
                If Index = 0 Then
                    _FormatChamps(Index).Nombre = CInt(Math.Floor(_Valeur.TotalMinutes))
                    _FormatChamps(Index).NombreMin = 0
                    _FormatChamps(Index).NombreMax = 99
                Else
                    _FormatChamps(Index).Nombre = _Valeur.Minutes
                    _FormatChamps(Index).NombreMin = 0
                    _FormatChamps(Index).NombreMax = 59
                End If
            ElseIf _FormatChamps(Index).Format = "s"c Then
                If Index = 0 Then
                    _FormatChamps(Index).Nombre = CInt(Math.Floor(_Valeur.TotalSeconds))
                    _FormatChamps(Index).NombreMin = 0
                    _FormatChamps(Index).NombreMax = 99
                Else
                    _FormatChamps(Index).Nombre = _Valeur.Seconds
                    _FormatChamps(Index).NombreMin = 0
                    _FormatChamps(Index).NombreMax = 59
                End If
            ElseIf _FormatChamps(Index).Format = "f"c Then
                ' Ticks within the current second, scaled to the field width. With fff, 1.2345678 s
                ' leaves 2,345,678 ticks, and dividing by 10^4 drops the rest to give 234.
                _FormatChamps(Index).Nombre = CInt((_Valeur.Ticks Mod TimeSpan.TicksPerSecond) \ CLng(10 ^ (7 - _FormatChamps(Index).Taille)))
                _FormatChamps(Index).NombreMin = 0
                _FormatChamps(Index).NombreMax = 9999 \ CInt(10 ^ (4 - _FormatChamps(Index).Taille))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds _Valeur from the fields in list order. It then redraws the text and raises
    ''' ValueChanged only when the value differs.
    ''' </summary>
    Private Sub CalculerValeur()
        Dim ValeurPrecedente As TimeSpan
        Dim TicksFraction As Integer
        ' The previous value is kept so that ValueChanged fires only on a real change.
        ValeurPrecedente = _Valeur
        _Valeur = TimeSpan.Zero
        For index As Integer = 0 To _FormatChamps.Count - 1
            ' Out-of-range numbers wrap. Stepping up from 59 minutes gives 60, which becomes 0,
            ' and stepping down from 0 gives -1, which becomes 59.
            If _FormatChamps(index).Nombre < _FormatChamps(index).NombreMin Then
                _FormatChamps(index).Nombre = _FormatChamps(index).NombreMax
            ElseIf _FormatChamps(index).Nombre > _FormatChamps(index).NombreMax Then
                _FormatChamps(index).Nombre = _FormatChamps(index).NombreMin
            End If
            ' Each field adds its number less the matching component already in _Valeur. With
            ' fields 12, 34, 56 and 789, this builds 12 h, then 34 min, then 56 s, then 789 × 10^4
            ' = 7,890,000 ticks, giving 12:34:56.789.
            If _FormatChamps(index).Format = "h"c Then
                _Valeur = _Valeur.Add(TimeSpan.FromHours(_FormatChamps(index).Nombre - _Valeur.Hours))
            ElseIf _FormatChamps(index).Format = "m"c Then
                _Valeur = _Valeur.Add(TimeSpan.FromMinutes(_FormatChamps(index).Nombre - _Valeur.Minutes))
            ElseIf _FormatChamps(index).Format = "s"c Then
                _Valeur = _Valeur.Add(TimeSpan.FromSeconds(_FormatChamps(index).Nombre - _Valeur.Seconds))
            ElseIf _FormatChamps(index).Format = "f"c Then
                TicksFraction = CInt(_FormatChamps(index).Nombre * 10 ^ (7 - _FormatChamps(index).Taille))
                _Valeur = _Valeur.Add(TimeSpan.FromTicks(TicksFraction - _Valeur.Ticks Mod TimeSpan.TicksPerSecond))
            End If
        Next
        AfficherTexte()
        SelectionnerChamps()
        If _Valeur <> ValeurPrecedente Then
            RaiseEvent ValueChanged(Me, New EventArgs())
        End If
    End Sub

    Private Sub AfficherTexte()
        MyBase.Text = Conversion.TimeSpanVersString(_Valeur, _Format)
        MesurerLargeurCaracteres()
    End Sub

    Private Sub MesurerLargeurCaracteres()
        Dim g As Graphics
        Dim Format As StringFormat
        ' Each entry measures the prefix that ends at that character, which gives the cumulative
        ' right edges that OnMouseDown compares with the click position. MeasureTrailingSpaces
        ' makes spaces count in the width. Empty text leaves an empty array.
        ReDim _LargeurCaracteres(MyBase.Text.Length - 1)
        g = CreateGraphics()
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        Format = New StringFormat(StringFormat.GenericTypographic)
        Format.FormatFlags = StringFormatFlags.MeasureTrailingSpaces
        For i As Integer = 0 To _LargeurCaracteres.Length - 1
            _LargeurCaracteres(i) = g.MeasureString(MyBase.Text.Substring(0, i + 1), Font, Width, Format).Width
        Next
        g.Dispose()
        Format.Dispose()
    End Sub

    ''' <summary>
    ''' Wraps _Index, so moving left from the first field lands on the last and moving right from
    ''' the last lands on the first, then selects that field's characters. An empty field list
    ''' selects nothing, and read-only mode clears the selection.
    ''' </summary>
    Private Sub SelectionnerChamps()
        If Not _LectureSeule Then
            If _Index < 0 Then
                _Index = _FormatChamps.Count - 1
            ElseIf _Index > _FormatChamps.Count - 1 Then
                _Index = 0
            End If
            If _FormatChamps.Count <> 0 Then
                Me.Select(_FormatChamps(_Index).IndexDebut, _FormatChamps(_Index).Taille)
            End If
        Else
            Me.Select(0, 0)
        End If
    End Sub

#End Region

#Region "GESTION DES EVENEMENTS"

    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        ' On a fresh focus, the first digit typed replaces the current field.
        _ResetNombreSaisie = True
        API.HideCaret(Me.Controls(1).Handle)
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
        If Not _LectureSeule Then
            ' Any positive delta steps up once per notification, and any other delta steps down.
            If e.Delta > 0 Then
                _FormatChamps(_Index).Nombre += 1
            Else
                _FormatChamps(_Index).Nombre -= 1
            End If
            CalculerValeur()
        End If
        API.HideCaret(Me.Controls(1).Handle)
        ' The base handler steps through UpButton and DownButton, which then do nothing.
        _MoletteEnCours = True
        MyBase.OnMouseWheel(e)
        _MoletteEnCours = False
    End Sub

    Private Sub MouseMoveControl2(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' While a button is held, the selection is forced back to the current field, so dragging
        ' cannot select other characters.
        If MouseButtons <> Windows.Forms.MouseButtons.None Then
            SelectionnerChamps()
            API.HideCaret(Me.Controls(1).Handle)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Same rule as MouseMoveControl2, for moves over this control itself.
        If MouseButtons <> Windows.Forms.MouseButtons.None Then
            SelectionnerChamps()
            API.HideCaret(Me.Controls(1).Handle)
        End If
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        If Not _LectureSeule Then
            Dim IndexChamps As Integer
            Dim IndexCaractere As Integer
            Dim IndexPrecedent As Integer
            IndexCaractere = 0
            IndexPrecedent = _Index
            ' Finds the first character whose right edge is at or past the click. A click beyond
            ' the text gives the text length.
            While IndexCaractere < _LargeurCaracteres.Length AndAlso e.X > _LargeurCaracteres(IndexCaractere)
                IndexCaractere += 1
            End While
            IndexChamps = 0
            ' Takes the first field whose end is not before that character. With the default
            ' format, the colon at character 3 skips hh (3 > 0 + 2) and stops at mm (3 <= 5 + 2),
            ' and the space at 7 also gives mm. Past the last field the index equals the count,
            ' and SelectionnerChamps wraps it to 0.
            While IndexChamps < _FormatChamps.Count AndAlso IndexCaractere > _FormatChamps(IndexChamps).IndexDebut + _FormatChamps(IndexChamps).Taille
                IndexChamps += 1
            End While
            _Index = IndexChamps
            ' Typing restarts only when the click moves to another field.
            If IndexPrecedent <> _Index Then
                _ResetNombreSaisie = True
            End If
            SelectionnerChamps()
        End If
        API.HideCaret(Me.Controls(1).Handle)
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        ' Reapplies the field selection after the base class has handled the release.
        SelectionnerChamps()
        API.HideCaret(Me.Controls(1).Handle)
        MyBase.OnMouseUp(mevent)
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        If Not _LectureSeule Then
            ' Digits are left for OnKeyPress. Every other key is handled here, and its key press
            ' is suppressed.
            If (e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.D9) OrElse (e.KeyCode >= Keys.NumPad0 AndAlso e.KeyCode <= Keys.NumPad9) Then
                e.Handled = False
            Else
                If e.KeyCode = Keys.Up Then
                    _FormatChamps(_Index).Nombre += 1
                    CalculerValeur()
                ElseIf e.KeyCode = Keys.Down Then
                    _FormatChamps(_Index).Nombre -= 1
                    CalculerValeur()
                ElseIf e.KeyCode = Keys.Delete Then
                    ' Delete resets the field to its minimum and stays on it.
                    _FormatChamps(_Index).Nombre = _FormatChamps(_Index).NombreMin
                    CalculerValeur()
                ElseIf e.KeyCode = Keys.Back Then
                    _FormatChamps(_Index).Nombre = _FormatChamps(_Index).NombreMin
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
                e.Handled = True
                e.SuppressKeyPress = True
            End If
        Else
            ' Read-only: every key is consumed, so the text box never edits the text itself.
            e.Handled = True
            e.SuppressKeyPress = True
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If Not _LectureSeule Then
            Dim NombreSaisi As Integer
            ' Only digit keys arrive here while editable, because OnKeyDown suppresses the key
            ' press for every other key. A digit key that gives a symbol, with Shift or on some
            ' layouts, changes nothing.
            If Integer.TryParse(e.KeyChar, NombreSaisi) Then
                With (_FormatChamps(_Index))
                    ' Shifts the new digit in from the right and keeps at most Taille digits. For
                    ' mm at 4, typing 7 gives (4 Mod 10) × 10 + 7 = 47, and then 5 gives 75, which
                    ' is above 59 and so becomes 5. A pending reset also keeps only the digit.
                    .Nombre = (.Nombre Mod CInt(10 ^ (.Taille - 1))) * 10 + NombreSaisi
                    If _ResetNombreSaisie OrElse .Nombre > .NombreMax Then
                        .Nombre = NombreSaisi
                    End If
                    _ResetNombreSaisie = False
                End With
                CalculerValeur()
            End If
            e.Handled = True
        End If
        MyBase.OnKeyPress(e)
    End Sub

    Public Overrides Sub UpButton()
        ' Runs for spin-button clicks. It is skipped while OnMouseWheel has already stepped the
        ' same notification.
        If Not _LectureSeule AndAlso Not _MoletteEnCours Then
            _FormatChamps(_Index).Nombre += 1
            CalculerValeur()
        End If
        API.HideCaret(Me.Controls(1).Handle)
    End Sub

    Public Overrides Sub DownButton()
        ' Same as UpButton, but steps down.
        If Not _LectureSeule AndAlso Not _MoletteEnCours Then
            _FormatChamps(_Index).Nombre -= 1
            CalculerValeur()
        End If
        API.HideCaret(Me.Controls(1).Handle)
    End Sub

#End Region

End Class
