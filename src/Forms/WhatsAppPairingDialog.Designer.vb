Namespace Forms
Partial Class WhatsAppPairingDialog
    Inherits System.Windows.Forms.Form

    Friend WithEvents _qrPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents _codeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _statusLabel As System.Windows.Forms.Label
    Friend WithEvents _instructionLabel As System.Windows.Forms.Label
    Friend WithEvents _closeButton As System.Windows.Forms.Button

    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me._qrPictureBox = New System.Windows.Forms.PictureBox()
        Me._codeTextBox = New System.Windows.Forms.TextBox()
        Me._statusLabel = New System.Windows.Forms.Label()
        Me._instructionLabel = New System.Windows.Forms.Label()
        Me._closeButton = New System.Windows.Forms.Button()
        CType(Me._qrPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        '_qrPictureBox
        '
        Me._qrPictureBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me._qrPictureBox.Location = New System.Drawing.Point(30, 52)
        Me._qrPictureBox.Name = "_qrPictureBox"
        Me._qrPictureBox.Size = New System.Drawing.Size(300, 300)
        Me._qrPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me._qrPictureBox.TabIndex = 0
        Me._qrPictureBox.TabStop = False
        '
        '_codeTextBox
        '
        Me._codeTextBox.Location = New System.Drawing.Point(30, 52)
        Me._codeTextBox.Multiline = True
        Me._codeTextBox.Name = "_codeTextBox"
        Me._codeTextBox.ReadOnly = True
        Me._codeTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me._codeTextBox.Size = New System.Drawing.Size(300, 300)
        Me._codeTextBox.TabIndex = 0
        Me._codeTextBox.Visible = False
        '
        '_statusLabel
        '
        Me._statusLabel.Location = New System.Drawing.Point(30, 360)
        Me._statusLabel.Name = "_statusLabel"
        Me._statusLabel.Size = New System.Drawing.Size(300, 40)
        Me._statusLabel.TabIndex = 1
        Me._statusLabel.Text = "جاري انتظار ربط WhatsApp..."
        Me._statusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        '_instructionLabel
        '
        Me._instructionLabel.Location = New System.Drawing.Point(30, 14)
        Me._instructionLabel.Name = "_instructionLabel"
        Me._instructionLabel.Size = New System.Drawing.Size(300, 30)
        Me._instructionLabel.TabIndex = 2
        Me._instructionLabel.Text = "قم بمسح رمز QR باستخدام هاتفك"
        Me._instructionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        '_closeButton
        '
        Me._closeButton.Location = New System.Drawing.Point(140, 408)
        Me._closeButton.Name = "_closeButton"
        Me._closeButton.Size = New System.Drawing.Size(90, 30)
        Me._closeButton.TabIndex = 3
        Me._closeButton.Text = "إغلاق"
        Me._closeButton.UseVisualStyleBackColor = True
        '
        'WhatsAppPairingDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(360, 450)
        Me.Controls.Add(Me._instructionLabel)
        Me.Controls.Add(Me._qrPictureBox)
        Me.Controls.Add(Me._codeTextBox)
        Me.Controls.Add(Me._statusLabel)
        Me.Controls.Add(Me._closeButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WhatsAppPairingDialog"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.RightToLeftLayout = True
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ربط WhatsApp"
        CType(Me._qrPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
End Namespace
