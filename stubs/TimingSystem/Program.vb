' Stand-in for the race timing system that EliteRelay connects to; not the real system.
' Usage: mono TimingSystem.exe PORT [FRAMES]
' Listens on PORT, prints each line that a client sends (EliteRelay sends "$99"), and sends the
' frames file (frames.txt beside the program unless FRAMES is given), one line after another with
' CR LF, to each client that connects. Stop it with Ctrl+C.
Imports System.IO
Imports System.Net
Imports Syvivex.MyNetwork

Module Program

    Private WithEvents _Serveur As New ServeurTcp
    Private _Trames As String

    Sub Main(ByVal Arguments() As String)
        Dim Fichier As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "frames.txt")
        If Arguments.Length > 1 Then Fichier = Arguments(1)
        _Trames = String.Join(vbCrLf, File.ReadAllLines(Fichier)) & vbCrLf
        _Serveur.Demarrer(Integer.Parse(Arguments(0)))
        Console.WriteLine("Timing system stand-in listening on port " & _Serveur.PortLocal)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Private Sub Serveur_ClientConnect(ByVal sender As Object, ByVal e As IpEventArgs) Handles _Serveur.ClientConnect
        Console.WriteLine("Client " & e.IpDistanteEndPoint.ToString & " connected, frames sent")
        _Serveur.EnvoyerDonnees(_Trames, e.IpDistanteEndPoint)
    End Sub

    ''' <summary>
    ''' Prints the complete lines received so far and keeps an unfinished line for the next read.
    ''' </summary>
    Private Sub Serveur_DataReceived(ByVal sender As Object, ByVal e As IpEventArgs) Handles _Serveur.DataReceived
        Dim Texte As String = _Serveur.ObtenirBufferClient(e.IpDistanteEndPoint)
        Dim Fin As Integer = Texte.LastIndexOf(vbLf)
        If Fin = -1 Then Exit Sub
        For Each Ligne As String In Texte.Substring(0, Fin).Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Console.WriteLine(e.IpDistanteEndPoint.ToString & " > " & Ligne)
        Next
        _Serveur.SupprimerBufferClient(e.IpDistanteEndPoint, 0, Fin + 1)
    End Sub

End Module
