Imports System.Net

''' <summary>
''' IPv4 address editor built on DomainUpDown. The text reads "000 . 000 . 000 . 000": four
''' decimal parts of three digits, so leading zeros never make a part octal.
''' </summary>
Public Class IpAddressControl
    Inherits DomainUpDown

    Public Overloads Property DoubleBuffered() As Boolean
        Get
            Return MyBase.DoubleBuffered
        End Get
        Set(ByVal value As Boolean)
            MyBase.DoubleBuffered = value
        End Set
    End Property

    ''' <summary>
    ''' Each part of the text between dots is read as a decimal number. A part that is missing or
    ''' that does not parse as 0 to 255 counts as 0, so "192.168.001.010" gives 192.168.1.10.
    ''' </summary>
    Public Property Value() As IPAddress
        Get
            Dim Parties() As String = Text.Split("."c)
            Dim Octets(3) As Byte
            For i As Integer = 0 To Math.Min(Parties.Length, Octets.Length) - 1
                Byte.TryParse(Parties(i).Trim, Octets(i))
            Next
            Return New IPAddress(Octets)
        End Get
        Set(ByVal value As IPAddress)
            Dim Octets() As Byte = value.GetAddressBytes
            Text = String.Format("{0:000} . {1:000} . {2:000} . {3:000}", Octets(0), Octets(1), Octets(2), Octets(3))
        End Set
    End Property

    Public Sub New()
        MyBase.DoubleBuffered = False
        Value = IPAddress.Any
    End Sub

End Class
