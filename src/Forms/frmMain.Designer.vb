Namespace Forms
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Friend WithEvents _statusTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _refreshButton As System.Windows.Forms.Button
    Friend WithEvents _settingsButton As System.Windows.Forms.Button
    Friend WithEvents _queueButton As System.Windows.Forms.Button
    Friend WithEvents _exitButton As System.Windows.Forms.Button
    Friend WithEvents _trayIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents _trayMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents _trayOpenItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents _trayQueueItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents _traySettingsItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents _trayExitItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents _trayNotificationsItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents _trayUpdatesItem As System.Windows.Forms.ToolStripMenuItem

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me._statusTextBox = New System.Windows.Forms.TextBox()
        Me._refreshButton = New System.Windows.Forms.Button()
        Me._settingsButton = New System.Windows.Forms.Button()
        Me._queueButton = New System.Windows.Forms.Button()
        Me._exitButton = New System.Windows.Forms.Button()
        Me.components = New System.ComponentModel.Container()
        Me._trayMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me._trayOpenItem = New System.Windows.Forms.ToolStripMenuItem()
        Me._trayQueueItem = New System.Windows.Forms.ToolStripMenuItem()
        Me._traySettingsItem = New System.Windows.Forms.ToolStripMenuItem()
        Me._trayExitItem = New System.Windows.Forms.ToolStripMenuItem()
        Me._trayNotificationsItem = New System.Windows.Forms.ToolStripMenuItem()
        Me._trayUpdatesItem = New System.Windows.Forms.ToolStripMenuItem()
        Me._trayIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.SuspendLayout()
        '
        '_statusTextBox
        '
        Me._statusTextBox.Location = New System.Drawing.Point(12, 12)
        Me._statusTextBox.Multiline = True
        Me._statusTextBox.Name = "_statusTextBox"
        Me._statusTextBox.ReadOnly = True
        Me._statusTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me._statusTextBox.Size = New System.Drawing.Size(436, 170)
        Me._statusTextBox.TabIndex = 0
        '
        '_refreshButton
        '
        Me._refreshButton.Location = New System.Drawing.Point(12, 196)
        Me._refreshButton.Size = New System.Drawing.Size(90, 30)
        Me._refreshButton.TabIndex = 1
        Me._refreshButton.Text = "Refresh"
        Me._refreshButton.UseVisualStyleBackColor = True
        '
        '_settingsButton
        '
        Me._settingsButton.Location = New System.Drawing.Point(120, 196)
        Me._settingsButton.Size = New System.Drawing.Size(110, 30)
        Me._settingsButton.TabIndex = 2
        Me._settingsButton.Text = "Settings"
        Me._settingsButton.UseVisualStyleBackColor = True
        '
        '_queueButton
        '
        Me._queueButton.Location = New System.Drawing.Point(240, 196)
        Me._queueButton.Size = New System.Drawing.Size(110, 30)
        Me._queueButton.TabIndex = 3
        Me._queueButton.Text = "WhatsApp Queue"
        Me._queueButton.UseVisualStyleBackColor = True
        '
        '_exitButton
        '
        Me._exitButton.Location = New System.Drawing.Point(358, 196)
        Me._exitButton.Size = New System.Drawing.Size(90, 30)
        Me._exitButton.TabIndex = 4
        Me._exitButton.Text = "Exit"
        Me._exitButton.UseVisualStyleBackColor = True
        '
        '_trayMenu
        '
        Me._trayMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._trayOpenItem, Me._trayNotificationsItem, Me._trayUpdatesItem, Me._trayQueueItem, Me._traySettingsItem, Me._trayExitItem})
        Me._trayMenu.Name = "_trayMenu"
        Me._trayMenu.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me._trayMenu.ShowImageMargin = False
        '
        '_trayOpenItem
        '
        Me._trayOpenItem.Name = "_trayOpenItem"
        Me._trayOpenItem.Size = New System.Drawing.Size(150, 22)
        Me._trayOpenItem.Text = "فتح"
        '
        '_trayQueueItem
        '
        Me._trayQueueItem.Name = "_trayQueueItem"
        Me._trayQueueItem.Size = New System.Drawing.Size(150, 22)
        Me._trayQueueItem.Text = "قائمة انتظار واتساب"
        '
        '_traySettingsItem
        '
        Me._traySettingsItem.Name = "_traySettingsItem"
        Me._traySettingsItem.Size = New System.Drawing.Size(150, 22)
        Me._traySettingsItem.Text = "الإعدادات"
        '
        '_trayExitItem
        '
        Me._trayExitItem.Name = "_trayExitItem"
        Me._trayExitItem.Size = New System.Drawing.Size(150, 22)
        Me._trayExitItem.Text = "خروج"
        '
        '_trayNotificationsItem
        '
        Me._trayNotificationsItem.Name = "_trayNotificationsItem"
        Me._trayNotificationsItem.Size = New System.Drawing.Size(150, 22)
        Me._trayNotificationsItem.Text = "الإشعارات"
        '
        '_trayUpdatesItem
        '
        Me._trayUpdatesItem.Name = "_trayUpdatesItem"
        Me._trayUpdatesItem.Size = New System.Drawing.Size(150, 22)
        Me._trayUpdatesItem.Text = "التحقق من التحديثات"
        '
        '_trayIcon
        '
        Me._trayIcon.ContextMenuStrip = Me._trayMenu
        Me._trayIcon.Text = "TeltaDex Agent"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(460, 240)
        Me.Controls.Add(Me._statusTextBox)
        Me.Controls.Add(Me._refreshButton)
        Me.Controls.Add(Me._settingsButton)
        Me.Controls.Add(Me._queueButton)
        Me.Controls.Add(Me._exitButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TeltaDex Agent"
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
