Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Settings of EliteRelay, kept in one XML file in the user's application data folder. Lire gives
''' the defaults when the file does not exist yet.
''' </summary>
Public Class Parametres
    ''' <summary>
    ''' Window bounds; Rectangle.Empty keeps the designer's size and position.
    ''' </summary>
    Public FormMain As Rectangle = Rectangle.Empty
    ''' <summary>
    ''' Column widths of the client list; 0 keeps the designer's width.
    ''' </summary>
    Public LargeurColonneAdresseIp As Integer = 0
    Public LargeurColonnePort As Integer = 0
    Public LargeurColonneDateHeureConnexion As Integer = 0
    ''' <summary>
    ''' Culture code of the interface, one of Langue.ObtenirLangues.
    ''' </summary>
    Public Langue As String = "fr"
    Public ChronometrageAdresseIp As String = "127.0.0.1"
    Public ChronometrageAdressePort As Integer = 50000
    Public RaceMonitorActiver As Boolean = True
    Public RaceMonitorPort As Integer = 50001
    Public RaceMonitorNombreClientsMax As Integer = 50

    Private Shared ReadOnly Property Fichier As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "EliteRelay", "Parametres.xml")
        End Get
    End Property

    Public Shared Function Lire() As Parametres
        If Not File.Exists(Fichier) Then Return New Parametres
        Using Flux As New FileStream(Fichier, FileMode.Open, FileAccess.Read)
            Return DirectCast(New XmlSerializer(GetType(Parametres)).Deserialize(Flux), Parametres)
        End Using
    End Function

    Public Shared Sub Ecrire(ByVal Parametres As Parametres)
        Directory.CreateDirectory(Path.GetDirectoryName(Fichier))
        Using Flux As New FileStream(Fichier, FileMode.Create, FileAccess.Write)
            Dim Serialiseur As New XmlSerializer(GetType(Parametres))
            Serialiseur.Serialize(Flux, Parametres)
        End Using
    End Sub

End Class
