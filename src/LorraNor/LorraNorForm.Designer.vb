Namespace LorraNor
Partial Class LorraNorForm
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
        Me.VersionActuelleLabel = New System.Windows.Forms.Label()
        Me.ExpDateLabel = New System.Windows.Forms.Label()
        Me.VersionRécenteLabel = New System.Windows.Forms.Label()
        Me.UsrNameLabel = New System.Windows.Forms.Label()
        Me.LicenseLabel = New System.Windows.Forms.Label()
        Me.MAJBtn = New System.Windows.Forms.Button()
        Me.UtilisateurTextBox = New MyControls.ViewOnlyTextBox()
        Me.NoLicenceTextBox = New MyControls.ViewOnlyTextBox()
        Me.FinSoutienTechTextBox = New MyControls.ViewOnlyTextBox()
        Me.ObnoRioVersionTextBox = New MyControls.ViewOnlyTextBox()
        Me.LastVersionTextBox = New MyControls.ViewOnlyTextBox()
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'VersionActuelleLabel
        '
        Me.VersionActuelleLabel.AutoSize = True
        Me.VersionActuelleLabel.Location = New System.Drawing.Point(20, 110)
        Me.VersionActuelleLabel.Name = "VersionActuelleLabel"
        Me.VersionActuelleLabel.Size = New System.Drawing.Size(133, 13)
        Me.VersionActuelleLabel.TabIndex = 0
        Me.VersionActuelleLabel.Text = "Version actuelle :"
        '
        'ExpDateLabel
        '
        Me.ExpDateLabel.AutoSize = True
        Me.ExpDateLabel.Location = New System.Drawing.Point(20, 80)
        Me.ExpDateLabel.Name = "ExpDateLabel"
        Me.ExpDateLabel.Size = New System.Drawing.Size(176, 13)
        Me.ExpDateLabel.TabIndex = 1
        Me.ExpDateLabel.Text = "Date d' expiration :"
        '
        'VersionRécenteLabel
        '
        Me.VersionRécenteLabel.AutoSize = True
        Me.VersionRécenteLabel.Location = New System.Drawing.Point(20, 140)
        Me.VersionRécenteLabel.Name = "VersionRécenteLabel"
        Me.VersionRécenteLabel.Size = New System.Drawing.Size(165, 13)
        Me.VersionRécenteLabel.TabIndex = 2
        Me.VersionRécenteLabel.Text = "Version la plus récente :"
        '
        'UsrNameLabel
        '
        Me.UsrNameLabel.AutoSize = True
        Me.UsrNameLabel.Location = New System.Drawing.Point(20, 20)
        Me.UsrNameLabel.Name = "UsrNameLabel"
        Me.UsrNameLabel.Size = New System.Drawing.Size(87, 13)
        Me.UsrNameLabel.TabIndex = 4
        Me.UsrNameLabel.Text = "Nom de l' utilisateur connecté :"
        '
        'LicenseLabel
        '
        Me.LicenseLabel.AutoSize = True
        Me.LicenseLabel.Location = New System.Drawing.Point(20, 50)
        Me.LicenseLabel.Name = "LicenseLabel"
        Me.LicenseLabel.Size = New System.Drawing.Size(99, 13)
        Me.LicenseLabel.TabIndex = 5
        Me.LicenseLabel.Text = "No de licence :"
        '
        'MAJBtn
        '
        Me.MAJBtn.Enabled = False
        Me.MAJBtn.Location = New System.Drawing.Point(180, 182)
        Me.MAJBtn.Name = "MAJBtn"
        Me.MAJBtn.Size = New System.Drawing.Size(75, 23)
        Me.MAJBtn.TabIndex = 6
        Me.MAJBtn.Text = "MAJ"
        Me.MAJBtn.UseVisualStyleBackColor = True
        '
        'UtilisateurTextBox
        '
        Me.UtilisateurTextBox.ForeColor = System.Drawing.Color.Black
        Me.UtilisateurTextBox.Location = New System.Drawing.Point(209, 20)
        Me.UtilisateurTextBox.Name = "UtilisateurTextBox"
        Me.UtilisateurTextBox.Size = New System.Drawing.Size(300, 20)
        Me.UtilisateurTextBox.TabIndex = 7
        '
        'NoLicenceTextBox
        '
        Me.NoLicenceTextBox.ForeColor = System.Drawing.Color.Black
        Me.NoLicenceTextBox.Location = New System.Drawing.Point(209, 50)
        Me.NoLicenceTextBox.Name = "NoLicenceTextBox"
        Me.NoLicenceTextBox.Size = New System.Drawing.Size(300, 20)
        Me.NoLicenceTextBox.TabIndex = 8
        '
        'FinSoutienTechTextBox
        '
        Me.FinSoutienTechTextBox.ForeColor = System.Drawing.Color.Black
        Me.FinSoutienTechTextBox.Location = New System.Drawing.Point(209, 80)
        Me.FinSoutienTechTextBox.Name = Resources2.StringTable.GetString(9920)
        Me.FinSoutienTechTextBox.Size = New System.Drawing.Size(300, 20)
        Me.FinSoutienTechTextBox.TabIndex = 9
        '
        'ObnoRioVersionTextBox
        '
        Me.ObnoRioVersionTextBox.ForeColor = System.Drawing.Color.Black
        Me.ObnoRioVersionTextBox.Location = New System.Drawing.Point(209, 110)
        Me.ObnoRioVersionTextBox.Name = Resources2.StringTable.GetString(9966)
        Me.ObnoRioVersionTextBox.Size = New System.Drawing.Size(300, 20)
        Me.ObnoRioVersionTextBox.TabIndex = 10
        '
        'LastVersionTextBox
        '
        Me.LastVersionTextBox.ForeColor = System.Drawing.Color.Black
        Me.LastVersionTextBox.Location = New System.Drawing.Point(209, 140)
        Me.LastVersionTextBox.Name = Resources2.StringTable.GetString(10010)
        Me.LastVersionTextBox.Size = New System.Drawing.Size(300, 20)
        Me.LastVersionTextBox.TabIndex = 11
        '
        'CancelBtn
        '
        Me.CancelBtn.Location = New System.Drawing.Point(277, 182)
        Me.CancelBtn.Name = Resources2.StringTable.GetString(10050)
        Me.CancelBtn.Size = New System.Drawing.Size(75, 23)
        Me.CancelBtn.TabIndex = 13
        Me.CancelBtn.Text = Resources2.StringTable.GetString(10072)
        Me.CancelBtn.UseVisualStyleBackColor = True
        '
        'LorraNorForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(533, 223)
        Me.Controls.Add(Me.CancelBtn)
        Me.Controls.Add(Me.LastVersionTextBox)
        Me.Controls.Add(Me.ObnoRioVersionTextBox)
        Me.Controls.Add(Me.FinSoutienTechTextBox)
        Me.Controls.Add(Me.NoLicenceTextBox)
        Me.Controls.Add(Me.UtilisateurTextBox)
        Me.Controls.Add(Me.MAJBtn)
        Me.Controls.Add(Me.LicenseLabel)
        Me.Controls.Add(Me.UsrNameLabel)
        Me.Controls.Add(Me.VersionRécenteLabel)
        Me.Controls.Add(Me.ExpDateLabel)
        Me.Controls.Add(Me.VersionActuelleLabel)
        Me.DoubleBuffered = True
        Me.Name = "LorraNorForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = Resources2.StringTable.GetString(10120)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents VersionActuelleLabel As System.Windows.Forms.Label
    Friend WithEvents ExpDateLabel As System.Windows.Forms.Label
    Friend WithEvents VersionRécenteLabel As System.Windows.Forms.Label
    Friend WithEvents UsrNameLabel As System.Windows.Forms.Label
    Friend WithEvents LicenseLabel As System.Windows.Forms.Label
    Friend WithEvents MAJBtn As System.Windows.Forms.Button
    Friend WithEvents UtilisateurTextBox As MyControls.ViewOnlyTextBox
    Friend WithEvents NoLicenceTextBox As MyControls.ViewOnlyTextBox
    Friend WithEvents FinSoutienTechTextBox As MyControls.ViewOnlyTextBox
    Friend WithEvents ObnoRioVersionTextBox As MyControls.ViewOnlyTextBox
    Friend WithEvents LastVersionTextBox As MyControls.ViewOnlyTextBox
    Friend WithEvents CancelBtn As System.Windows.Forms.Button
End Class
End Namespace
