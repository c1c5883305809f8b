Namespace MessageBoxDemo
Partial Class MessageBoxForm
    Inherits System.Windows.Forms.Form

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.Container

    Private panel1 As GradientPanel
    Private button1 As Button
    Private label1 As Label
    Private label2 As Label

    ''' <summary>
    ''' Die verwendeten Ressourcen bereinigen.
    ''' </summary>
    ''' <param name="disposing">True, wenn verwaltete Ressourcen gelöscht werden sollen; andernfalls False.</param>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso (components IsNot Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "Vom Windows Form-Designer generierter Code"

    ''' <summary>
    ''' Erforderliche Methode für die Designerunterstützung.
    ''' Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
    ''' </summary>
    Private Sub InitializeComponent()
        Me.panel1 = New MessageBoxForm.GradientPanel()
        Me.label2 = New System.Windows.Forms.Label()
        Me.label1 = New System.Windows.Forms.Label()
        Me.button1 = New System.Windows.Forms.Button()
        Me.panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'panel1
        '
        Me.panel1.SetBeginColor(System.Drawing.Color.White)
        Me.panel1.Controls.Add(Me.label2)
        Me.panel1.Controls.Add(Me.label1)
        Me.panel1.Controls.Add(Me.button1)
        Me.panel1.SetDrawBorder(False)
        Me.panel1.SetUseDiagonalGradient(True)
        Me.panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panel1.SetEndColor(System.Drawing.Color.FromArgb(157, 211, 252))
        Me.panel1.SetUseHorizontalGradient(True)
        Me.panel1.SetUseCenteredGradient(True)
        Me.panel1.Location = New System.Drawing.Point(0, 0)
        Me.panel1.Name = "panel1"
        Me.panel1.SetUseGlossyEffect(False)
        Me.panel1.Size = New System.Drawing.Size(282, 154)
        Me.panel1.TabIndex = 0
        '
        'label2
        '
        Me.label2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.label2.BackColor = System.Drawing.Color.Transparent
        Me.label2.Location = New System.Drawing.Point(8, 32)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(268, 88)
        Me.label2.TabIndex = 2
        Me.label2.Text = "This is the Text"
        '
        'label1
        '
        Me.label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.label1.BackColor = System.Drawing.Color.Transparent
        Me.label1.Font = New System.Drawing.Font(Me.label1.Font.FontFamily, 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.label1.Location = New System.Drawing.Point(0, 8)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(280, 16)
        Me.label1.TabIndex = 1
        Me.label1.Text = "Titles"
        Me.label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'button1
        '
        Me.button1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.button1.BackColor = System.Drawing.SystemColors.Control
        Me.button1.Location = New System.Drawing.Point(200, 127)
        Me.button1.Name = "button1"
        Me.button1.Size = New System.Drawing.Size(75, 20)
        Me.button1.TabIndex = 0
        Me.button1.Text = "OK"
        Me.button1.UseVisualStyleBackColor = False
        AddHandler Me.button1.Click, AddressOf Me.button1_Click
        '
        'MessageBoxForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(282, 154)
        Me.Controls.Add(Me.panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "MessageBoxForm"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
End Namespace
