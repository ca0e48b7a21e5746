''' <summary>
''' Languages of the interface: one culture code for each lang resource that ships (French in the
''' neutral resources, English in the "en" satellite), with its name in that language.
''' </summary>
Public NotInheritable Class Langue

    Public Shared Function ObtenirLangues() As String()
        Return New String() {"fr", "en"}
    End Function

    Public Shared Function ObtenirNomLangues() As String()
        Return New String() {"Français", "English"}
    End Function

End Class
