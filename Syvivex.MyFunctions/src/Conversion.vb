Public NotInheritable Class Conversion

    ''' <summary>
    ''' Writes a duration with the same character positions as Format, so a control can select a
    ''' field in the text at the field's index in Format. Each run of h, m, s or f letters (not
    ''' preceded by \) is replaced by its number, zero-padded to the run's width; every other
    ''' character is copied. Hours are the total hours; a leading m or s field is the total minutes
    ''' or seconds, a later one the 0 to 59 component; f is the fraction of the second with as many
    ''' digits as the run. "hh : mm : ss . fff" with 1 h 2 min 3.045 s gives "01 : 02 : 03 . 045".
    ''' </summary>
    Public Shared Function TimeSpanVersString(ByVal Valeur As TimeSpan, ByVal Format As String) As String
        Dim Texte As New System.Text.StringBuilder
        Dim Index As Integer = 0
        Dim NumeroChamp As Integer = 0
        While Index < Format.Length
            If "hmsf".IndexOf(Format(Index)) <> -1 AndAlso (Index = 0 OrElse Format(Index - 1) <> "\"c) Then
                Dim Taille As Integer = 1
                While Index + Taille < Format.Length AndAlso "hmsf".IndexOf(Format(Index + Taille)) <> -1
                    Taille += 1
                End While
                Dim Nombre As Long
                Select Case Format(Index)
                    Case "h"c
                        Nombre = CLng(Math.Floor(Valeur.TotalHours))
                    Case "m"c
                        Nombre = If(NumeroChamp = 0, CLng(Math.Floor(Valeur.TotalMinutes)), Valeur.Minutes)
                    Case "s"c
                        Nombre = If(NumeroChamp = 0, CLng(Math.Floor(Valeur.TotalSeconds)), Valeur.Seconds)
                    Case Else
                        Nombre = (Valeur.Ticks Mod TimeSpan.TicksPerSecond) \ CLng(10 ^ (7 - Taille))
                End Select
                Texte.Append(Nombre.ToString("D" & Taille))
                Index += Taille
                NumeroChamp += 1
            Else
                Texte.Append(Format(Index))
                Index += 1
            End If
        End While
        Return Texte.ToString
    End Function

End Class
