Namespace Forms
Partial Class UpdateAvailableDialog
    Inherits System.Windows.Forms.Form

    Friend WithEvents _currentVersionLabel As System.Windows.Forms.Label
    Friend WithEvents _newVersionLabel As System.Windows.Forms.Label
    Friend WithEvents _requiredLabel As System.Windows.Forms.Label
    Friend WithEvents _releaseNotesLabel As System.Windows.Forms.Label
    Friend WithEvents _releaseNotesTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _statusLabel As System.Windows.Forms.Label
    Friend WithEvents _progressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents _updateNowButton As System.Windows.Forms.Button
    Friend WithEvents _laterButton As System.Windows.Forms.Button

    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me._currentVersionLabel = New System.Windows.Forms.Label()
        Me._newVersionLabel = New System.Windows.Forms.Label()
        Me._requiredLabel = New System.Windows.Forms.Label()
        Me._releaseNotesLabel = New System.Windows.Forms.Label()
        Me._releaseNotesTextBox = New System.Windows.Forms.TextBox()
        Me._statusLabel = New System.Windows.Forms.Label()
        Me._progressBar = New System.Windows.Forms.ProgressBar()
        Me._updateNowButton = New System.Windows.Forms.Button()
        Me._laterButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        '_currentVersionLabel
        '
        Me._currentVersionLabel.AutoSize = True
        Me._currentVersionLabel.Location = New System.Drawing.Point(16, 18)
        Me._currentVersionLabel.Name = "_currentVersionLabel"
        Me._currentVersionLabel.Size = New System.Drawing.Size(120, 13)
        Me._currentVersionLabel.TabIndex = 0
        Me._currentVersionLabel.Text = "Current version:"
        '
        '_newVersionLabel
        '
        Me._newVersionLabel.AutoSize = True
        Me._newVersionLabel.Location = New System.Drawing.Point(16, 46)
        Me._newVersionLabel.Name = "_newVersionLabel"
        Me._newVersionLabel.Size = New System.Drawing.Size(100, 13)
        Me._newVersionLabel.TabIndex = 1
        Me._newVersionLabel.Text = "New version:"
        '
        '_requiredLabel
        '
        Me._requiredLabel.ForeColor = System.Drawing.Color.Firebrick
        Me._requiredLabel.Location = New System.Drawing.Point(16, 74)
        Me._requiredLabel.Name = "_requiredLabel"
        Me._requiredLabel.Size = New System.Drawing.Size(548, 22)
        Me._requiredLabel.TabIndex = 2
        Me._requiredLabel.Text = "This update is required."
        Me._requiredLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me._requiredLabel.Visible = False
        '
        '_releaseNotesLabel
        '
        Me._releaseNotesLabel.AutoSize = True
        Me._releaseNotesLabel.Location = New System.Drawing.Point(16, 106)
        Me._releaseNotesLabel.Name = "_releaseNotesLabel"
        Me._releaseNotesLabel.Size = New System.Drawing.Size(90, 13)
        Me._releaseNotesLabel.TabIndex = 3
        Me._releaseNotesLabel.Text = "Release Notes"
        '
        '_releaseNotesTextBox
        '
        Me._releaseNotesTextBox.Location = New System.Drawing.Point(16, 126)
        Me._releaseNotesTextBox.Multiline = True
        Me._releaseNotesTextBox.Name = "_releaseNotesTextBox"
        Me._releaseNotesTextBox.ReadOnly = True
        Me._releaseNotesTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me._releaseNotesTextBox.Size = New System.Drawing.Size(548, 300)
        Me._releaseNotesTextBox.TabIndex = 4
        Me._releaseNotesTextBox.Text = ""
        '
        '_progressBar
        '
        Me._progressBar.Location = New System.Drawing.Point(16, 440)
        Me._progressBar.Name = "_progressBar"
        Me._progressBar.Size = New System.Drawing.Size(548, 20)
        Me._progressBar.TabIndex = 5
        Me._progressBar.Visible = False
        '
        '_statusLabel
        '
        Me._statusLabel.Location = New System.Drawing.Point(16, 470)
        Me._statusLabel.Name = "_statusLabel"
        Me._statusLabel.Size = New System.Drawing.Size(548, 30)
        Me._statusLabel.TabIndex = 6
        Me._statusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        '_updateNowButton
        '
        Me._updateNowButton.Location = New System.Drawing.Point(340, 510)
        Me._updateNowButton.Name = "_updateNowButton"
        Me._updateNowButton.Size = New System.Drawing.Size(110, 32)
        Me._updateNowButton.TabIndex = 7
        Me._updateNowButton.Text = "Update Now"
        Me._updateNowButton.UseVisualStyleBackColor = True
        '
        '_laterButton
        '
        Me._laterButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._laterButton.Location = New System.Drawing.Point(460, 510)
        Me._laterButton.Name = "_laterButton"
        Me._laterButton.Size = New System.Drawing.Size(104, 32)
        Me._laterButton.TabIndex = 8
        Me._laterButton.Text = "Later"
        Me._laterButton.UseVisualStyleBackColor = True
        '
        'UpdateAvailableDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(580, 560)
        Me.Controls.Add(Me._currentVersionLabel)
        Me.Controls.Add(Me._newVersionLabel)
        Me.Controls.Add(Me._requiredLabel)
        Me.Controls.Add(Me._releaseNotesLabel)
        Me.Controls.Add(Me._releaseNotesTextBox)
        Me.Controls.Add(Me._progressBar)
        Me.Controls.Add(Me._statusLabel)
        Me.Controls.Add(Me._updateNowButton)
        Me.Controls.Add(Me._laterButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UpdateAvailableDialog"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.RightToLeftLayout = True
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Update Available"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
