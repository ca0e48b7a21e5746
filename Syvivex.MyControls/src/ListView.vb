''' <summary>
''' List view whose double buffering can be set from outside, to avoid flicker while rows change.
''' </summary>
Public Class ListView
    Inherits System.Windows.Forms.ListView

    Public Overloads Property DoubleBuffered() As Boolean
        Get
            Return MyBase.DoubleBuffered
        End Get
        Set(ByVal value As Boolean)
            MyBase.DoubleBuffered = value
        End Set
    End Property

End Class
