<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.msMenu = New System.Windows.Forms.MenuStrip()
        Me.tsmiRaceMonitor = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiRaceMonitorInitialisation = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiRaceMonitorRafraichir = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiOutils = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiReseau = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiOutilsSeparateur1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmiLangue = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.tsslChronometrage = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslRaceMonitor = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslRaceMonitorNombreClients = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslRaceMonitorNombreClientsValeur = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.tsbRaceMonitorInitialisation = New System.Windows.Forms.ToolStripButton()
        Me.tsbRaceMonitorRafraichir = New System.Windows.Forms.ToolStripButton()
        Me.lvClients = New Syvivex.MyControls.ListView()
        Me.cClientsAdresseIp = New System.Windows.Forms.ColumnHeader()
        Me.cClientsPort = New System.Windows.Forms.ColumnHeader()
        Me.cClientsDateHeureConnexion = New System.Windows.Forms.ColumnHeader()
        Me.msMenu.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'msMenu
        '
        Me.msMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiRaceMonitor, Me.tsmiOutils})
        Me.msMenu.Location = New System.Drawing.Point(0, 0)
        Me.msMenu.Name = "msMenu"
        Me.msMenu.Size = New System.Drawing.Size(635, 24)
        Me.msMenu.TabIndex = 1
        Me.msMenu.Text = "MenuStrip1"
        '
        'tsmiRaceMonitor
        '
        Me.tsmiRaceMonitor.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiRaceMonitorInitialisation, Me.tsmiRaceMonitorRafraichir})
        Me.tsmiRaceMonitor.Name = "tsmiRaceMonitor"
        Me.tsmiRaceMonitor.Size = New System.Drawing.Size(110, 20)
        Me.tsmiRaceMonitor.Text = "tsmiRaceMonitor"
        '
        'tsmiRaceMonitorInitialisation
        '
        Me.tsmiRaceMonitorInitialisation.Image = Global.EliteRelay.My.Resources.Resources.DonneesInitialisation16x16
        Me.tsmiRaceMonitorInitialisation.Name = "tsmiRaceMonitorInitialisation"
        Me.tsmiRaceMonitorInitialisation.Size = New System.Drawing.Size(229, 22)
        Me.tsmiRaceMonitorInitialisation.Text = "tsmiRaceMonitorInitialisation"
        '
        'tsmiRaceMonitorRafraichir
        '
        Me.tsmiRaceMonitorRafraichir.Image = Global.EliteRelay.My.Resources.Resources.DonneesRafraichir16x16
        Me.tsmiRaceMonitorRafraichir.Name = "tsmiRaceMonitorRafraichir"
        Me.tsmiRaceMonitorRafraichir.Size = New System.Drawing.Size(229, 22)
        Me.tsmiRaceMonitorRafraichir.Text = "tsmiRaceMonitorRafraichir"
        '
        'tsmiOutils
        '
        Me.tsmiOutils.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiReseau, Me.tsmiOutilsSeparateur1, Me.tsmiLangue})
        Me.tsmiOutils.Name = "tsmiOutils"
        Me.tsmiOutils.Size = New System.Drawing.Size(73, 20)
        Me.tsmiOutils.Text = "tsmiOutils"
        '
        'tsmiReseau
        '
        Me.tsmiReseau.Image = Global.EliteRelay.My.Resources.Resources.Reseau16x16
        Me.tsmiReseau.Name = "tsmiReseau"
        Me.tsmiReseau.Size = New System.Drawing.Size(136, 22)
        Me.tsmiReseau.Text = "tsmiReseau"
        '
        'tsmiOutilsSeparateur1
        '
        Me.tsmiOutilsSeparateur1.Name = "tsmiOutilsSeparateur1"
        Me.tsmiOutilsSeparateur1.Size = New System.Drawing.Size(133, 6)
        '
        'tsmiLangue
        '
        Me.tsmiLangue.Name = "tsmiLangue"
        Me.tsmiLangue.Size = New System.Drawing.Size(136, 22)
        Me.tsmiLangue.Text = "tsmiLangue"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslChronometrage, Me.tsslRaceMonitor, Me.tsslRaceMonitorNombreClients, Me.tsslRaceMonitorNombreClientsValeur})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 527)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.ShowItemToolTips = True
        Me.StatusStrip1.Size = New System.Drawing.Size(635, 22)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 2
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tsslChronometrage
        '
        Me.tsslChronometrage.Name = "tsslChronometrage"
        Me.tsslChronometrage.Size = New System.Drawing.Size(108, 17)
        Me.tsslChronometrage.Text = "tsslChronometrage"
        '
        'tsslRaceMonitor
        '
        Me.tsslRaceMonitor.Margin = New System.Windows.Forms.Padding(30, 3, 0, 2)
        Me.tsslRaceMonitor.Name = "tsslRaceMonitor"
        Me.tsslRaceMonitor.Size = New System.Drawing.Size(92, 17)
        Me.tsslRaceMonitor.Text = "tsslRaceMonitor"
        '
        'tsslRaceMonitorNombreClients
        '
        Me.tsslRaceMonitorNombreClients.Margin = New System.Windows.Forms.Padding(30, 3, 0, 2)
        Me.tsslRaceMonitorNombreClients.Name = "tsslRaceMonitorNombreClients"
        Me.tsslRaceMonitorNombreClients.Size = New System.Drawing.Size(172, 17)
        Me.tsslRaceMonitorNombreClients.Text = "tsslRaceMonitorNombreClients"
        '
        'tsslRaceMonitorNombreClientsValeur
        '
        Me.tsslRaceMonitorNombreClientsValeur.Name = "tsslRaceMonitorNombreClientsValeur"
        Me.tsslRaceMonitorNombreClientsValeur.Size = New System.Drawing.Size(13, 17)
        Me.tsslRaceMonitorNombreClientsValeur.Text = "0"
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'ToolStrip1
        '
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbRaceMonitorInitialisation, Me.tsbRaceMonitorRafraichir})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(635, 31)
        Me.ToolStrip1.TabIndex = 5
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'tsbRaceMonitorInitialisation
        '
        Me.tsbRaceMonitorInitialisation.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbRaceMonitorInitialisation.Image = Global.EliteRelay.My.Resources.Resources.DonneesInitialisation24x24
        Me.tsbRaceMonitorInitialisation.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbRaceMonitorInitialisation.Name = "tsbRaceMonitorInitialisation"
        Me.tsbRaceMonitorInitialisation.Size = New System.Drawing.Size(28, 28)
        Me.tsbRaceMonitorInitialisation.Text = "tsbRaceMonitorInitialisation"
        '
        'tsbRaceMonitorRafraichir
        '
        Me.tsbRaceMonitorRafraichir.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbRaceMonitorRafraichir.Image = Global.EliteRelay.My.Resources.Resources.DonneesRafraichir24x24
        Me.tsbRaceMonitorRafraichir.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbRaceMonitorRafraichir.Name = "tsbRaceMonitorRafraichir"
        Me.tsbRaceMonitorRafraichir.Size = New System.Drawing.Size(28, 28)
        Me.tsbRaceMonitorRafraichir.Text = "tsbRaceMonitorRafraichir"
        '
        'lvClients
        '
        Me.lvClients.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvClients.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.cClientsAdresseIp, Me.cClientsPort, Me.cClientsDateHeureConnexion})
        Me.lvClients.DoubleBuffered = True
        Me.lvClients.Location = New System.Drawing.Point(12, 73)
        Me.lvClients.Name = "lvClients"
        Me.lvClients.Size = New System.Drawing.Size(611, 442)
        Me.lvClients.TabIndex = 6
        Me.lvClients.UseCompatibleStateImageBehavior = False
        Me.lvClients.View = System.Windows.Forms.View.Details
        '
        'cClientsAdresseIp
        '
        Me.cClientsAdresseIp.Text = "cClientsAdresseIp"
        Me.cClientsAdresseIp.Width = 159
        '
        'cClientsPort
        '
        Me.cClientsPort.Text = "cClientsPort"
        Me.cClientsPort.Width = 90
        '
        'cClientsDateHeureConnexion
        '
        Me.cClientsDateHeureConnexion.Text = "cClientsDateHeureConnexion"
        Me.cClientsDateHeureConnexion.Width = 273
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(635, 549)
        Me.Controls.Add(Me.lvClients)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.msMenu)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FormMain"
        Me.msMenu.ResumeLayout(False)
        Me.msMenu.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents msMenu As System.Windows.Forms.MenuStrip
    Friend WithEvents tsmiOutils As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiLangue As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiReseau As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiOutilsSeparateur1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents tsslChronometrage As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslRaceMonitor As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbRaceMonitorInitialisation As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbRaceMonitorRafraichir As System.Windows.Forms.ToolStripButton
    Friend WithEvents lvClients As Syvivex.MyControls.ListView
    Friend WithEvents cClientsAdresseIp As System.Windows.Forms.ColumnHeader
    Friend WithEvents cClientsDateHeureConnexion As System.Windows.Forms.ColumnHeader
    Friend WithEvents tsmiRaceMonitor As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiRaceMonitorInitialisation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiRaceMonitorRafraichir As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsslRaceMonitorNombreClients As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslRaceMonitorNombreClientsValeur As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents cClientsPort As System.Windows.Forms.ColumnHeader

End Class
