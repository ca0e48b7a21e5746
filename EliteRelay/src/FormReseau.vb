' A dialog for editing the network settings held in FormMain.Parametres: the timing source's IP
' address and port, and whether the race monitor is enabled with its port and maximum client
' count. The constructor localizes the captions and then loads the stored values into the
' controls. The values are copied back only when OK is clicked, so closing the dialog any other
' way leaves the settings unchanged.
Option Strict On
Option Explicit On
Imports System.Net
Public Class FormReseau
    Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        AfficherTexteCulture()
        ' This must come after InitializeComponent because it fills controls that the designer
        ' creates there.
        LireDonnees()
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
    End Sub

    Private Sub LireDonnees()
        With FormMain.Parametres
            ' IPAddress.Parse throws a FormatException if the stored text is not a valid address.
            ipChronometrageAdresseIp.Value = IPAddress.Parse(.ChronometrageAdresseIp)
            numChronometragePort.Value = .ChronometrageAdressePort
            chkRaceMonitorActiver.Checked = .RaceMonitorActiver
            numRaceMonitorPort.Value = .RaceMonitorPort
            numRaceMonitorClientsMax.Value = .RaceMonitorNombreClientsMax
        End With
    End Sub

    Private Sub EcrireDonnees()
        With FormMain.Parametres
            ' ToString produces the address text that LireDonnees parses back on the next opening.
            .ChronometrageAdresseIp = ipChronometrageAdresseIp.Value.ToString
            ' CInt rounds the Decimal control value to an Integer.
            .ChronometrageAdressePort = CInt(numChronometragePort.Value)
            .RaceMonitorActiver = chkRaceMonitorActiver.Checked
            .RaceMonitorPort = CInt(numRaceMonitorPort.Value)
            .RaceMonitorNombreClientsMax = CInt(numRaceMonitorClientsMax.Value)
        End With
    End Sub

    Private Sub AfficherTexteCulture()
        Me.Text = My.Resources.lang.Reseau
        Me.gbChronometrage.Text = My.Resources.lang.Chronometrage
        Me.lblChronometrageAdresseIp.Text = My.Resources.lang.AdresseIp & " :"
        Me.lblChronometragePort.Text = My.Resources.lang.Port & " :"
        Me.gbRaceMonitor.Text = My.Resources.lang.RaceMonitor
        Me.chkRaceMonitorActiver.Text = My.Resources.lang.Activer
        Me.lblRaceMonitorPort.Text = My.Resources.lang.Port & " :"
        Me.lblRaceMonitorClientsMax.Text = My.Resources.lang.ClientsMaximum & " :"
        Me.btOk.Text = My.Resources.lang.Ok
        Me.btAnnuler.Text = My.Resources.lang.Annuler
    End Sub

    ''' <summary>
    ''' Port and client limit stay editable only while the race monitor is enabled.
    ''' </summary>
    Private Sub chkRaceMonitorActiver_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRaceMonitorActiver.CheckedChanged
        lblRaceMonitorPort.Enabled = chkRaceMonitorActiver.Checked
        numRaceMonitorPort.Enabled = chkRaceMonitorActiver.Checked
        lblRaceMonitorClientsMax.Enabled = chkRaceMonitorActiver.Checked
        numRaceMonitorClientsMax.Enabled = chkRaceMonitorActiver.Checked
    End Sub

    Private Sub btOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btOk.Click
        EcrireDonnees()
    End Sub
End Class
