''' <summary>
''' Group box whose title shows an image followed by the text, in its own colour and font. The
''' border runs through the middle of the title, which is drawn over it on the control's back colour.
''' </summary>
Public Class GroupBox
    Inherits System.Windows.Forms.GroupBox

    Private _Image As Image
    Private _TextColor As Color
    Private _TextFont As Font
    ''' <summary>
    ''' Space in pixels on each side of the title and between the image and the text.
    ''' </summary>
    Private Const MARGE_TITRE As Integer = 3

    Public Overloads Property DoubleBuffered() As Boolean
        Get
            Return MyBase.DoubleBuffered
        End Get
        Set(ByVal value As Boolean)
            MyBase.DoubleBuffered = value
        End Set
    End Property

    Public Property Image() As Image
        Get
            Return _Image
        End Get
        Set(ByVal value As Image)
            _Image = value
            Invalidate()
        End Set
    End Property

    Public Property TextColor() As Color
        Get
            Return _TextColor
        End Get
        Set(ByVal value As Color)
            _TextColor = value
            Invalidate()
        End Set
    End Property

    Public Property TextFont() As Font
        Get
            Return _TextFont
        End Get
        Set(ByVal value As Font)
            _TextFont = value
            Invalidate()
        End Set
    End Property

    Public Sub New()
        MyBase.DoubleBuffered = False
        _TextColor = ForeColor
        _TextFont = Font
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim TailleTexte As Size = TextRenderer.MeasureText(Text, _TextFont)
        Dim LargeurImage As Integer = 0
        Dim HauteurTitre As Integer = TailleTexte.Height
        If _Image IsNot Nothing Then
            LargeurImage = _Image.Width + MARGE_TITRE
            HauteurTitre = Math.Max(HauteurTitre, _Image.Height)
        End If
        ' The frame starts halfway down the title, and the title hides the frame behind it.
        Dim HautCadre As Integer = HauteurTitre \ 2
        e.Graphics.DrawRectangle(SystemPens.ControlDark, 0, HautCadre, Width - 1, Height - HautCadre - 1)
        Using Fond As New SolidBrush(BackColor)
            e.Graphics.FillRectangle(Fond, 2 * MARGE_TITRE, 0, LargeurImage + TailleTexte.Width + 2 * MARGE_TITRE, HauteurTitre)
        End Using
        If _Image IsNot Nothing Then
            e.Graphics.DrawImage(_Image, 3 * MARGE_TITRE, (HauteurTitre - _Image.Height) \ 2, _Image.Width, _Image.Height)
        End If
        TextRenderer.DrawText(e.Graphics, Text, _TextFont, New Point(3 * MARGE_TITRE + LargeurImage, (HauteurTitre - TailleTexte.Height) \ 2), _TextColor)
    End Sub

End Class
