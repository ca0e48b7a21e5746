<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormReseau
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
        Me.btAnnuler = New System.Windows.Forms.Button
        Me.btOk = New System.Windows.Forms.Button
        Me.gbRaceMonitor = New Syvivex.MyControls.GroupBox
        Me.numRaceMonitorClientsMax = New System.Windows.Forms.NumericUpDown
        Me.lblRaceMonitorClientsMax = New System.Windows.Forms.Label
        Me.chkRaceMonitorActiver = New System.Windows.Forms.CheckBox
        Me.numRaceMonitorPort = New System.Windows.Forms.NumericUpDown
        Me.lblRaceMonitorPort = New System.Windows.Forms.Label
        Me.gbChronometrage = New Syvivex.MyControls.GroupBox
        Me.ipChronometrageAdresseIp = New Syvivex.MyControls.IpAddressControl
        Me.numChronometragePort = New System.Windows.Forms.NumericUpDown
        Me.lblChronometrageAdresseIp = New System.Windows.Forms.Label
        Me.lblChronometragePort = New System.Windows.Forms.Label
        Me.gbRaceMonitor.SuspendLayout()
        CType(Me.numRaceMonitorClientsMax, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numRaceMonitorPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbChronometrage.SuspendLayout()
        CType(Me.numChronometragePort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btAnnuler
        '
        Me.btAnnuler.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btAnnuler.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btAnnuler.Location = New System.Drawing.Point(348, 263)
        Me.btAnnuler.Name = "btAnnuler"
        Me.btAnnuler.Size = New System.Drawing.Size(78, 23)
        Me.btAnnuler.TabIndex = 10
        Me.btAnnuler.Text = "btAnnuler"
        Me.btAnnuler.UseVisualStyleBackColor = True
        '
        'btOk
        '
        Me.btOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btOk.Location = New System.Drawing.Point(264, 263)
        Me.btOk.Name = "btOk"
        Me.btOk.Size = New System.Drawing.Size(78, 23)
        Me.btOk.TabIndex = 9
        Me.btOk.Text = "btOk"
        Me.btOk.UseVisualStyleBackColor = True
        '
        'gbRaceMonitor
        '
        Me.gbRaceMonitor.Controls.Add(Me.numRaceMonitorClientsMax)
        Me.gbRaceMonitor.Controls.Add(Me.lblRaceMonitorClientsMax)
        Me.gbRaceMonitor.Controls.Add(Me.chkRaceMonitorActiver)
        Me.gbRaceMonitor.Controls.Add(Me.numRaceMonitorPort)
        Me.gbRaceMonitor.Controls.Add(Me.lblRaceMonitorPort)
        Me.gbRaceMonitor.DoubleBuffered = False
        Me.gbRaceMonitor.Image = Global.EliteRelay.My.Resources.Resources.Serveur24x24
        Me.gbRaceMonitor.Location = New System.Drawing.Point(9, 100)
        Me.gbRaceMonitor.Margin = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.gbRaceMonitor.Name = "gbRaceMonitor"
        Me.gbRaceMonitor.Padding = New System.Windows.Forms.Padding(21, 21, 13, 0)
        Me.gbRaceMonitor.Size = New System.Drawing.Size(416, 134)
        Me.gbRaceMonitor.TabIndex = 20
        Me.gbRaceMonitor.Text = "gbRaceMonitor"
        Me.gbRaceMonitor.TextColor = System.Drawing.Color.Black
        Me.gbRaceMonitor.TextFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        '
        'numRaceMonitorClientsMax
        '
        Me.numRaceMonitorClientsMax.Enabled = False
        Me.numRaceMonitorClientsMax.Location = New System.Drawing.Point(180, 82)
        Me.numRaceMonitorClientsMax.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.numRaceMonitorClientsMax.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numRaceMonitorClientsMax.Name = "numRaceMonitorClientsMax"
        Me.numRaceMonitorClientsMax.Size = New System.Drawing.Size(65, 20)
        Me.numRaceMonitorClientsMax.TabIndex = 20
        Me.numRaceMonitorClientsMax.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblRaceMonitorClientsMax
        '
        Me.lblRaceMonitorClientsMax.Enabled = False
        Me.lblRaceMonitorClientsMax.Location = New System.Drawing.Point(24, 84)
        Me.lblRaceMonitorClientsMax.Margin = New System.Windows.Forms.Padding(3)
        Me.lblRaceMonitorClientsMax.Name = "lblRaceMonitorClientsMax"
        Me.lblRaceMonitorClientsMax.Size = New System.Drawing.Size(150, 26)
        Me.lblRaceMonitorClientsMax.TabIndex = 21
        Me.lblRaceMonitorClientsMax.Text = "lblRaceMonitorClientsMax"
        '
        'chkRaceMonitorActiver
        '
        Me.chkRaceMonitorActiver.AutoSize = True
        Me.chkRaceMonitorActiver.Location = New System.Drawing.Point(27, 24)
        Me.chkRaceMonitorActiver.Name = "chkRaceMonitorActiver"
        Me.chkRaceMonitorActiver.Size = New System.Drawing.Size(138, 17)
        Me.chkRaceMonitorActiver.TabIndex = 19
        Me.chkRaceMonitorActiver.Text = "chkRaceMonitorActiver"
        Me.chkRaceMonitorActiver.UseVisualStyleBackColor = True
        '
        'numRaceMonitorPort
        '
        Me.numRaceMonitorPort.Enabled = False
        Me.numRaceMonitorPort.Location = New System.Drawing.Point(180, 50)
        Me.numRaceMonitorPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.numRaceMonitorPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numRaceMonitorPort.Name = "numRaceMonitorPort"
        Me.numRaceMonitorPort.Size = New System.Drawing.Size(65, 20)
        Me.numRaceMonitorPort.TabIndex = 2
        Me.numRaceMonitorPort.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblRaceMonitorPort
        '
        Me.lblRaceMonitorPort.Enabled = False
        Me.lblRaceMonitorPort.Location = New System.Drawing.Point(24, 52)
        Me.lblRaceMonitorPort.Margin = New System.Windows.Forms.Padding(3)
        Me.lblRaceMonitorPort.Name = "lblRaceMonitorPort"
        Me.lblRaceMonitorPort.Size = New System.Drawing.Size(150, 26)
        Me.lblRaceMonitorPort.TabIndex = 18
        Me.lblRaceMonitorPort.Text = "lblRaceMonitorPort"
        '
        'gbChronometrage
        '
        Me.gbChronometrage.Controls.Add(Me.ipChronometrageAdresseIp)
        Me.gbChronometrage.Controls.Add(Me.numChronometragePort)
        Me.gbChronometrage.Controls.Add(Me.lblChronometrageAdresseIp)
        Me.gbChronometrage.Controls.Add(Me.lblChronometragePort)
        Me.gbChronometrage.DoubleBuffered = False
        Me.gbChronometrage.Image = Global.EliteRelay.My.Resources.Resources.Reseau24x24
        Me.gbChronometrage.Location = New System.Drawing.Point(9, 11)
        Me.gbChronometrage.Margin = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.gbChronometrage.Name = "gbChronometrage"
        Me.gbChronometrage.Padding = New System.Windows.Forms.Padding(21, 21, 13, 0)
        Me.gbChronometrage.Size = New System.Drawing.Size(416, 86)
        Me.gbChronometrage.TabIndex = 8
        Me.gbChronometrage.Text = "gbChronometrage"
        Me.gbChronometrage.TextColor = System.Drawing.Color.Black
        Me.gbChronometrage.TextFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        '
        'ipChronometrageAdresseIp
        '
        Me.ipChronometrageAdresseIp.DoubleBuffered = False
        Me.ipChronometrageAdresseIp.InterceptArrowKeys = False
        Me.ipChronometrageAdresseIp.Location = New System.Drawing.Point(180, 22)
        Me.ipChronometrageAdresseIp.Name = "ipChronometrageAdresseIp"
        Me.ipChronometrageAdresseIp.Size = New System.Drawing.Size(124, 20)
        Me.ipChronometrageAdresseIp.TabIndex = 19
        Me.ipChronometrageAdresseIp.Text = "000 . 000 . 000 . 000"
        '
        'numChronometragePort
        '
        Me.numChronometragePort.Location = New System.Drawing.Point(180, 54)
        Me.numChronometragePort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.numChronometragePort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numChronometragePort.Name = "numChronometragePort"
        Me.numChronometragePort.Size = New System.Drawing.Size(65, 20)
        Me.numChronometragePort.TabIndex = 2
        Me.numChronometragePort.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblChronometrageAdresseIp
        '
        Me.lblChronometrageAdresseIp.Location = New System.Drawing.Point(24, 24)
        Me.lblChronometrageAdresseIp.Margin = New System.Windows.Forms.Padding(3)
        Me.lblChronometrageAdresseIp.Name = "lblChronometrageAdresseIp"
        Me.lblChronometrageAdresseIp.Size = New System.Drawing.Size(150, 26)
        Me.lblChronometrageAdresseIp.TabIndex = 18
        Me.lblChronometrageAdresseIp.Text = "lblChronometrageAdresseIp"
        '
        'lblChronometragePort
        '
        Me.lblChronometragePort.Location = New System.Drawing.Point(24, 56)
        Me.lblChronometragePort.Margin = New System.Windows.Forms.Padding(3)
        Me.lblChronometragePort.Name = "lblChronometragePort"
        Me.lblChronometragePort.Size = New System.Drawing.Size(150, 26)
        Me.lblChronometragePort.TabIndex = 18
        Me.lblChronometragePort.Text = "lblChronometragePort"
        '
        'FormReseau
        '
        Me.AcceptButton = Me.btOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btAnnuler
        Me.ClientSize = New System.Drawing.Size(438, 298)
        Me.Controls.Add(Me.gbRaceMonitor)
        Me.Controls.Add(Me.gbChronometrage)
        Me.Controls.Add(Me.btAnnuler)
        Me.Controls.Add(Me.btOk)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormReseau"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FormReseau"
        Me.gbRaceMonitor.ResumeLayout(False)
        Me.gbRaceMonitor.PerformLayout()
        CType(Me.numRaceMonitorClientsMax, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numRaceMonitorPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbChronometrage.ResumeLayout(False)
        CType(Me.numChronometragePort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gbChronometrage As Syvivex.MyControls.GroupBox
    Friend WithEvents numChronometragePort As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblChronometrageAdresseIp As System.Windows.Forms.Label
    Friend WithEvents lblChronometragePort As System.Windows.Forms.Label
    Friend WithEvents btAnnuler As System.Windows.Forms.Button
    Friend WithEvents btOk As System.Windows.Forms.Button
    Friend WithEvents ipChronometrageAdresseIp As Syvivex.MyControls.IpAddressControl
    Friend WithEvents gbRaceMonitor As Syvivex.MyControls.GroupBox
    Friend WithEvents numRaceMonitorPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblRaceMonitorPort As System.Windows.Forms.Label
    Friend WithEvents chkRaceMonitorActiver As System.Windows.Forms.CheckBox
    Friend WithEvents numRaceMonitorClientsMax As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblRaceMonitorClientsMax As System.Windows.Forms.Label
End Class
