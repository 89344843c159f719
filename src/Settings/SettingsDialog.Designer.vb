Namespace Settings
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SettingsDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me._instanceTextBox = New System.Windows.Forms.TextBox()
        Me._apiKeyTextBox = New System.Windows.Forms.TextBox()
        Me._timeoutTextBox = New System.Windows.Forms.TextBox()
        Me._testButton = New System.Windows.Forms.Button()
        Me._pairButton = New System.Windows.Forms.Button()
        Me._saveButton = New System.Windows.Forms.Button()
        Me._cancelButton = New System.Windows.Forms.Button()
        Me._statusLabel = New System.Windows.Forms.Label()
        Me._instanceLabel = New System.Windows.Forms.Label()
        Me._apiKeyLabel = New System.Windows.Forms.Label()
        Me._timeoutLabel = New System.Windows.Forms.Label()
        Me._languageLabel = New System.Windows.Forms.Label()
        Me._languageComboBox = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        '_instanceTextBox
        '
        Me._instanceTextBox.Location = New System.Drawing.Point(176, 50)
        Me._instanceTextBox.Name = "_instanceTextBox"
        Me._instanceTextBox.Size = New System.Drawing.Size(280, 20)
        Me._instanceTextBox.TabIndex = 3
        '
        '_apiKeyTextBox
        '
        Me._apiKeyTextBox.Location = New System.Drawing.Point(176, 82)
        Me._apiKeyTextBox.Name = "_apiKeyTextBox"
        Me._apiKeyTextBox.Size = New System.Drawing.Size(280, 20)
        Me._apiKeyTextBox.TabIndex = 5
        Me._apiKeyTextBox.UseSystemPasswordChar = True
        '
        '_timeoutTextBox
        '
        Me._timeoutTextBox.Location = New System.Drawing.Point(176, 114)
        Me._timeoutTextBox.Name = "_timeoutTextBox"
        Me._timeoutTextBox.Size = New System.Drawing.Size(80, 20)
        Me._timeoutTextBox.TabIndex = 7
        Me._timeoutTextBox.Text = "30"
        '
        '_testButton
        '
        Me._testButton.Location = New System.Drawing.Point(134, 188)
        Me._testButton.Name = "_testButton"
        Me._testButton.Size = New System.Drawing.Size(120, 28)
        Me._testButton.TabIndex = 8
        Me._testButton.Text = "Test Connection"
        Me._testButton.UseVisualStyleBackColor = True
        '
        '_pairButton
        '
        Me._pairButton.Location = New System.Drawing.Point(16, 188)
        Me._pairButton.Name = "_pairButton"
        Me._pairButton.Size = New System.Drawing.Size(110, 28)
        Me._pairButton.TabIndex = 8
        Me._pairButton.Text = "ربط WhatsApp"
        Me._pairButton.UseVisualStyleBackColor = True
        '
        '_saveButton
        '
        Me._saveButton.Location = New System.Drawing.Point(262, 188)
        Me._saveButton.Name = "_saveButton"
        Me._saveButton.Size = New System.Drawing.Size(84, 28)
        Me._saveButton.TabIndex = 9
        Me._saveButton.Text = "Save"
        Me._saveButton.UseVisualStyleBackColor = True
        '
        '_cancelButton
        '
        Me._cancelButton.Location = New System.Drawing.Point(354, 188)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(84, 28)
        Me._cancelButton.TabIndex = 10
        Me._cancelButton.Text = "Cancel"
        Me._cancelButton.UseVisualStyleBackColor = True
        '
        '_statusLabel
        '
        Me._statusLabel.Location = New System.Drawing.Point(16, 228)
        Me._statusLabel.Name = "_statusLabel"
        Me._statusLabel.Size = New System.Drawing.Size(440, 84)
        Me._statusLabel.TabIndex = 11
        '
        '_instanceLabel
        '
        Me._instanceLabel.AutoSize = True
        Me._instanceLabel.Location = New System.Drawing.Point(16, 53)
        Me._instanceLabel.Name = "_instanceLabel"
        Me._instanceLabel.Size = New System.Drawing.Size(79, 13)
        Me._instanceLabel.TabIndex = 2
        Me._instanceLabel.Text = "Instance Name"
        '
        '_apiKeyLabel
        '
        Me._apiKeyLabel.AutoSize = True
        Me._apiKeyLabel.Location = New System.Drawing.Point(16, 85)
        Me._apiKeyLabel.Name = "_apiKeyLabel"
        Me._apiKeyLabel.Size = New System.Drawing.Size(45, 13)
        Me._apiKeyLabel.TabIndex = 4
        Me._apiKeyLabel.Text = "API Key"
        '
        '_timeoutLabel
        '
        Me._timeoutLabel.AutoSize = True
        Me._timeoutLabel.Location = New System.Drawing.Point(16, 117)
        Me._timeoutLabel.Name = "_timeoutLabel"
        Me._timeoutLabel.Size = New System.Drawing.Size(138, 13)
        Me._timeoutLabel.TabIndex = 6
        Me._timeoutLabel.Text = "Request Timeout (seconds)"
        '
        '_languageLabel
        '
        Me._languageLabel.AutoSize = True
        Me._languageLabel.Location = New System.Drawing.Point(16, 149)
        Me._languageLabel.Name = "_languageLabel"
        Me._languageLabel.Size = New System.Drawing.Size(30, 13)
        Me._languageLabel.TabIndex = 6
        Me._languageLabel.Text = "اللغة"
        '
        '_languageComboBox
        '
        Me._languageComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._languageComboBox.Location = New System.Drawing.Point(176, 146)
        Me._languageComboBox.Name = "_languageComboBox"
        Me._languageComboBox.Size = New System.Drawing.Size(140, 21)
        Me._languageComboBox.TabIndex = 6
        '
        'SettingsDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(472, 322)
        Me.Controls.Add(Me._instanceLabel)
        Me.Controls.Add(Me._apiKeyLabel)
        Me.Controls.Add(Me._timeoutLabel)
        Me.Controls.Add(Me._languageLabel)
        Me.Controls.Add(Me._languageComboBox)
        Me.Controls.Add(Me._instanceTextBox)
        Me.Controls.Add(Me._apiKeyTextBox)
        Me.Controls.Add(Me._timeoutTextBox)
        Me.Controls.Add(Me._pairButton)
        Me.Controls.Add(Me._testButton)
        Me.Controls.Add(Me._saveButton)
        Me.Controls.Add(Me._cancelButton)
        Me.Controls.Add(Me._statusLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SettingsDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TeltaDex Agent - Settings"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents _instanceTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _apiKeyTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _timeoutTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _testButton As System.Windows.Forms.Button
    Friend WithEvents _pairButton As System.Windows.Forms.Button
    Friend WithEvents _saveButton As System.Windows.Forms.Button
    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    Friend WithEvents _statusLabel As System.Windows.Forms.Label
    Friend WithEvents _instanceLabel As System.Windows.Forms.Label
    Friend WithEvents _apiKeyLabel As System.Windows.Forms.Label
    Friend WithEvents _timeoutLabel As System.Windows.Forms.Label
    Friend WithEvents _languageLabel As System.Windows.Forms.Label
    Friend WithEvents _languageComboBox As System.Windows.Forms.ComboBox
End Class
End Namespace
