' Checks the defaults given when no settings file exists, then writes settings, reads them back
' and compares them field by field. Also checks that every language code has a distinct localized
' name and a flag image.
Imports System.Globalization

''' <summary>
''' EliteRelay's settings file and its list of languages.
''' </summary>
<TestFixture>
Public Class ParametresTests

    <Test>
    Public Sub ParametresRelusTelsQuEcritsEtDefautsSansFichier()
        Dim Fichier As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "EliteRelay", "Parametres.xml")
        ' Removing the file makes Lire fall back to its defaults; File.Delete does not throw when
        ' the file is absent.
        IO.File.Delete(Fichier)
        Dim Defauts As Parametres = Parametres.Lire
        Assert.That(Defauts.ChronometrageAdresseIp, [Is].EqualTo("127.0.0.1"))
        Assert.That({Defauts.ChronometrageAdressePort, Defauts.RaceMonitorPort, Defauts.RaceMonitorNombreClientsMax}, [Is].All.InRange(1, 65535))
        Assert.That(Defauts.RaceMonitorActiver, [Is].True)
        Assert.That(Defauts.FormMain, [Is].EqualTo(Rectangle.Empty))
        Dim Ecrits As New Parametres With {.FormMain = New Rectangle(1, 2, 300, 400), .LargeurColonneAdresseIp = 10,
            .LargeurColonnePort = 20, .LargeurColonneDateHeureConnexion = 30, .Langue = "en", .ChronometrageAdresseIp = "10.0.0.5",
            .ChronometrageAdressePort = 4000, .RaceMonitorActiver = False, .RaceMonitorPort = 4001, .RaceMonitorNombreClientsMax = 3}
        Parametres.Ecrire(Ecrits)
        Dim Relus As Parametres = Parametres.Lire
        ' Reflection covers every public field, so a field added to Parametres is checked without
        ' changing this test.
        For Each Champ As Reflection.FieldInfo In GetType(Parametres).GetFields
            Assert.That(Champ.GetValue(Relus), [Is].EqualTo(Champ.GetValue(Ecrits)), Champ.Name)
        Next
        ' Leaves no settings file behind for the next test or run.
        IO.File.Delete(Fichier)
    End Sub

    <Test>
    Public Sub ChaqueLangueASonNomSonDrapeauEtSesTextes()
        Dim Codes() As String = Langue.ObtenirLangues
        Assert.That(Langue.ObtenirNomLangues, [Has].Length.EqualTo(Codes.Length))
        Dim Textes As New Resources.ResourceManager("EliteRelay.lang", GetType(Parametres).Assembly)
        Dim Images As New Resources.ResourceManager("EliteRelay.Resources", GetType(Parametres).Assembly)
        ' Each culture must give its own Langue text; a culture that fell back to the neutral
        ' resources would repeat a name and break uniqueness.
        Assert.That(Codes.Select(Function(Code) Textes.GetString("Langue", New CultureInfo(Code))), [Is].Unique)
        ' Every code needs a flag image named Langue_<code>16x16.
        Assert.That(Codes.Select(Function(Code) Images.GetObject("Langue_" & Code & "16x16")), [Has].None.Null)
    End Sub

End Class
