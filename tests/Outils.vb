''' <summary>
''' Helpers shared by the tests: free ports, waiting while the Windows Forms messages are pumped,
''' reading a socket as text, and acting on a dialog once its modal loop runs.
''' </summary>
Module Outils

    Function PortLibre() As Integer
        Dim Ecoute As New TcpListener(IPAddress.Loopback, 0)
        Ecoute.Start()
        PortLibre = CType(Ecoute.LocalEndpoint, IPEndPoint).Port
        Ecoute.Stop()
    End Function

    ''' <summary>
    ''' Pumps the message loop until Condition holds, or fails the test after Secondes.
    ''' </summary>
    Sub Attendre(ByVal Condition As Func(Of Boolean), Optional ByVal Secondes As Integer = 10)
        Dim Limite As DateTime = DateTime.Now.AddSeconds(Secondes)
        While Not Condition()
            If DateTime.Now > Limite Then Assert.Fail("Délai dépassé")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' Reads the socket, pumping the message loop, until the text received contains Attendu, and
    ''' returns all that text.
    ''' </summary>
    Function Lire(ByVal Client As TcpClient, ByVal Attendu As String) As String
        Dim Texte As New Text.StringBuilder
        Dim Octets(4095) As Byte
        Attendre(Function()
                     While Client.Available > 0
                         Texte.Append(Text.Encoding.UTF8.GetString(Octets, 0, Client.GetStream.Read(Octets, 0, Octets.Length)))
                     End While
                     Return Texte.ToString.Contains(Attendu)
                 End Function)
        Return Texte.ToString
    End Function

    ''' <summary>
    ''' Runs Action on the last open form of type T as soon as the message loop, modal or not,
    ''' finds one.
    ''' </summary>
    Sub QuandOuvert(Of T As Form)(ByVal Action As Action(Of T))
        Dim Minuterie As New Timer With {.Interval = 50}
        AddHandler Minuterie.Tick, Sub()
                                       Dim Dialogue As T = Application.OpenForms.OfType(Of T).LastOrDefault
                                       If Dialogue Is Nothing Then Exit Sub
                                       Minuterie.Dispose()
                                       Action(Dialogue)
                                   End Sub
        Minuterie.Start()
    End Sub

End Module
