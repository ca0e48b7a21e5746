' Extends the framework serial port so that every constructor switches text reads and writes to
' code page 1252, where each byte maps to one character, instead of the base class's ASCII
' default. Dispose first disposes the base class's internal stream, obtained by reflection, and
' then runs the normal dispose. PortsDisponibles lists port names, optionally keeps only those
' that can actually be opened, and returns them sorted.
Imports System.IO.Ports
Imports System.Reflection
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Public Class SerialPort
    Inherits System.IO.Ports.SerialPort
    Public Sub New()
        MyBase.New()
        Encoding = System.Text.Encoding.GetEncoding(1252)
    End Sub
    Public Sub New(ByVal PortSerie As String)
        MyBase.New(PortSerie)
        Encoding = System.Text.Encoding.GetEncoding(1252)
    End Sub
    Public Sub New(ByVal PortSerie As String, ByVal Vitesse As Integer)
        MyBase.New(PortSerie, Vitesse)
        Encoding = System.Text.Encoding.GetEncoding(1252)
    End Sub
    Public Sub New(ByVal PortSerie As String, ByVal Vitesse As Integer, ByVal Parite As Parity)
        MyBase.New(PortSerie, Vitesse, Parite)
        Encoding = System.Text.Encoding.GetEncoding(1252)
    End Sub
    Public Sub New(ByVal PortSerie As String, ByVal Vitesse As Integer, ByVal Parite As Parity, ByVal BitDonnees As Integer)
        MyBase.New(PortSerie, Vitesse, Parite, BitDonnees)
        Encoding = System.Text.Encoding.GetEncoding(1252)
    End Sub
    Public Sub New(ByVal PortSerie As String, ByVal Vitesse As Integer, ByVal Parite As Parity, ByVal BitDonnees As Integer, ByVal BitStop As StopBits)
        MyBase.New(PortSerie, Vitesse, Parite, BitDonnees, BitStop)
        Encoding = System.Text.Encoding.GetEncoding(1252)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Reads the base class's private internalSerialStream field by reflection. When the field
        ' is missing, as in Mono's SerialPort, or holds no stream, only the base Dispose runs. Any error while disposing the stream is
        ' swallowed, so the base Dispose is still reached.
        Dim SerialStream As Object = GetType(System.IO.Ports.SerialPort).GetField("internalSerialStream", BindingFlags.Instance Or BindingFlags.NonPublic)?.GetValue(Me)
        If SerialStream IsNot Nothing Then
            Try
                DirectCast(SerialStream, IO.Stream).Dispose()
            Catch
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Retourne les ports disponibles sur le système.
    ''' </summary>
    ''' <param name="TesterOuverture">Si TesterOuverture = True, teste l'ouverture des ports, les ports ne pouvant être ouvert ne sont pas retournés</param>
    ''' <returns>Tableau de port disponibles</returns>
    ''' <remarks>La vitesse de transmission série doit être inférieure à 256 kbits/seconde (2048 kbits/seconde
    ''' pour certains pilotes). Certains pilotes série ne renvoient que les périphériques physiques. Les ports numériques,
    ''' par exemple, n'apparaissent pas dans la liste renvoyée par GetPortNames.</remarks>
    Public Shared Function PortsDisponibles(ByVal TesterOuverture As Boolean) As String()
        Dim Ports As New List(Of String)
        Dim Port As SerialPort = Nothing
        Ports.AddRange(GetPortNames())
        If TesterOuverture Then
            Port = New SerialPort
            ' Iterates backwards so that RemoveAt(i) does not shift the entries still to be
            ' tested. One instance is reused and closed before each PortName change, because the
            ' name cannot be changed while the port is open.
            For i As Integer = Ports.Count - 1 To 0 Step -1
                If Port.IsOpen Then
                    Port.Close()
                End If
                Port.PortName = Ports(i)
                Try
                    Port.Open()
                Catch
                    ' A port that fails to open, for example because another program holds it, is
                    ' left out.
                    Ports.RemoveAt(i)
                End Try
            Next
            If Port.IsOpen Then
                Port.Close()
            End If
        End If
        ' Uses default string sorting, so COM10 comes before COM2.
        Ports.Sort()
        Return Ports.ToArray
    End Function
End Class
