Option Strict On
Option Explicit On


Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class lang

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '<summary>
        '  Retourne l'instance ResourceManager mise en cache utilisée par cette classe.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("EliteRelay.lang", GetType(lang).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '<summary>
        '  Remplace la propriété CurrentUICulture du thread actuel pour toutes
        '  les recherches de ressources à l'aide de cette classe de ressource fortement typée.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property Activer() As String
            Get
                Return ResourceManager.GetString("Activer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AdresseIp() As String
            Get
                Return ResourceManager.GetString("AdresseIp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Annuler() As String
            Get
                Return ResourceManager.GetString("Annuler", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Chronometrage() As String
            Get
                Return ResourceManager.GetString("Chronometrage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Clients() As String
            Get
                Return ResourceManager.GetString("Clients", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClientsMaximum() As String
            Get
                Return ResourceManager.GetString("ClientsMaximum", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Connexion() As String
            Get
                Return ResourceManager.GetString("Connexion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Erreur() As String
            Get
                Return ResourceManager.GetString("Erreur", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Initialisation() As String
            Get
                Return ResourceManager.GetString("Initialisation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Langue() As String
            Get
                Return ResourceManager.GetString("Langue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MessageErreurSurvenue() As String
            Get
                Return ResourceManager.GetString("MessageErreurSurvenue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MessageErreurSurvenue2() As String
            Get
                Return ResourceManager.GetString("MessageErreurSurvenue2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Ok() As String
            Get
                Return ResourceManager.GetString("Ok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Outils() As String
            Get
                Return ResourceManager.GetString("Outils", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Port() As String
            Get
                Return ResourceManager.GetString("Port", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RaceMonitor() As String
            Get
                Return ResourceManager.GetString("RaceMonitor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Rafraichir() As String
            Get
                Return ResourceManager.GetString("Rafraichir", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Reseau() As String
            Get
                Return ResourceManager.GetString("Reseau", resourceCulture)
            End Get
        End Property
    End Class

End Namespace
