' Application log shared by the Syvivex libraries and the programs that use them. Each entry is
' one line, time-stamped and tagged with its level, appended to a text file in the user's
' application data folder: <ApplicationData>\<program>\<program>.log. Writes from several threads
' are serialised by a lock. Verbose entries (each network send and receive) are left out.
Imports System.IO

Namespace Global.Syvivex.MyTrace

    Public NotInheritable Class TraceApp

        Private Const NIVEAU_MAXIMUM As TraceLevel = TraceLevel.Info
        Private Shared _ObjetSync As New Object
        Private Shared _Fichier As String

        ''' <summary>
        ''' The log file of the running program, named after the entry assembly.
        ''' </summary>
        Public Shared ReadOnly Property Fichier As String
            Get
                If _Fichier Is Nothing Then
                    Dim Programme As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly
                    Dim Nom As String = If(Programme Is Nothing, "Syvivex", Programme.GetName.Name)
                    _Fichier = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Nom, Nom & ".log")
                End If
                Return _Fichier
            End Get
        End Property

        Public Shared Sub Ecrire(ByVal ex As Exception)
            Ecrire(TraceLevel.Error, ex)
        End Sub

        Public Shared Sub Ecrire(ByVal TypeMessage As TraceLevel, ByVal ex As Exception)
            Ecrire(TypeMessage, ex.ToString)
        End Sub

        Public Shared Sub Ecrire(ByVal TypeMessage As TraceLevel, ByVal Texte As String)
            If TypeMessage > NIVEAU_MAXIMUM Then Exit Sub
            SyncLock _ObjetSync
                Directory.CreateDirectory(Path.GetDirectoryName(Fichier))
                File.AppendAllText(Fichier, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " [" & TypeMessage.ToString & "] " & Texte & Environment.NewLine)
            End SyncLock
        End Sub

    End Class

End Namespace
