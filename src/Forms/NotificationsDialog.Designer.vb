Namespace Forms
Partial Class NotificationsDialog
    Inherits System.Windows.Forms.Form

    Friend WithEvents _grid As System.Windows.Forms.DataGridView
    Friend WithEvents _unreadColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _titleColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _messageColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _typeColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _priorityColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _dateColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _idColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents _signInPanel As System.Windows.Forms.Panel
    Friend WithEvents _signInHintLabel As System.Windows.Forms.Label
    Friend WithEvents _usernameLabel As System.Windows.Forms.Label
    Friend WithEvents _usernameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _passwordLabel As System.Windows.Forms.Label
    Friend WithEvents _passwordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _signInButton As System.Windows.Forms.Button
    Friend WithEvents _refreshButton As System.Windows.Forms.Button
    Friend WithEvents _markReadButton As System.Windows.Forms.Button
    Friend WithEvents _markAllReadButton As System.Windows.Forms.Button
    Friend WithEvents _signOutButton As System.Windows.Forms.Button
    Friend WithEvents _closeButton As System.Windows.Forms.Button
    Friend WithEvents _statusLabel As System.Windows.Forms.Label

    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me._grid = New System.Windows.Forms.DataGridView()
        Me._signInPanel = New System.Windows.Forms.Panel()
        Me._signInHintLabel = New System.Windows.Forms.Label()
        Me._usernameLabel = New System.Windows.Forms.Label()
        Me._usernameTextBox = New System.Windows.Forms.TextBox()
        Me._passwordLabel = New System.Windows.Forms.Label()
        Me._passwordTextBox = New System.Windows.Forms.TextBox()
        Me._signInButton = New System.Windows.Forms.Button()
        Me._refreshButton = New System.Windows.Forms.Button()
        Me._markReadButton = New System.Windows.Forms.Button()
        Me._markAllReadButton = New System.Windows.Forms.Button()
        Me._signOutButton = New System.Windows.Forms.Button()
        Me._closeButton = New System.Windows.Forms.Button()
        Me._statusLabel = New System.Windows.Forms.Label()
        Me._unreadColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._titleColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._messageColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._typeColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._priorityColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._dateColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me._idColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me._grid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me._signInPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        '_grid
        '
        Me._grid.AllowUserToAddRows = False
        Me._grid.AllowUserToDeleteRows = False
        Me._grid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me._grid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me._idColumn, Me._unreadColumn, Me._titleColumn, Me._messageColumn, Me._typeColumn, Me._priorityColumn, Me._dateColumn})
        Me._grid.Location = New System.Drawing.Point(12, 12)
        Me._grid.MultiSelect = False
        Me._grid.Name = "_grid"
        Me._grid.ReadOnly = True
        Me._grid.RowHeadersVisible = False
        Me._grid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me._grid.Size = New System.Drawing.Size(928, 470)
        Me._grid.TabIndex = 0
        '
        '_signInPanel
        '
        Me._signInPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me._signInPanel.Controls.Add(Me._signInHintLabel)
        Me._signInPanel.Controls.Add(Me._usernameLabel)
        Me._signInPanel.Controls.Add(Me._usernameTextBox)
        Me._signInPanel.Controls.Add(Me._passwordLabel)
        Me._signInPanel.Controls.Add(Me._passwordTextBox)
        Me._signInPanel.Controls.Add(Me._signInButton)
        Me._signInPanel.Location = New System.Drawing.Point(12, 12)
        Me._signInPanel.Name = "_signInPanel"
        Me._signInPanel.Size = New System.Drawing.Size(928, 470)
        Me._signInPanel.TabIndex = 7
        Me._signInPanel.Visible = False
        '
        '_signInHintLabel
        '
        Me._signInHintLabel.Location = New System.Drawing.Point(0, 40)
        Me._signInHintLabel.Name = "_signInHintLabel"
        Me._signInHintLabel.Size = New System.Drawing.Size(926, 40)
        Me._signInHintLabel.TabIndex = 8
        Me._signInHintLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        '_usernameLabel
        '
        Me._usernameLabel.AutoSize = True
        Me._usernameLabel.Location = New System.Drawing.Point(330, 160)
        Me._usernameLabel.Name = "_usernameLabel"
        Me._usernameLabel.Size = New System.Drawing.Size(80, 13)
        Me._usernameLabel.TabIndex = 9
        Me._usernameLabel.Text = "Username"
        Me._usernameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        '_usernameTextBox
        '
        Me._usernameTextBox.Location = New System.Drawing.Point(420, 157)
        Me._usernameTextBox.Name = "_usernameTextBox"
        Me._usernameTextBox.Size = New System.Drawing.Size(220, 20)
        Me._usernameTextBox.TabIndex = 10
        '
        '_passwordLabel
        '
        Me._passwordLabel.AutoSize = True
        Me._passwordLabel.Location = New System.Drawing.Point(330, 210)
        Me._passwordLabel.Name = "_passwordLabel"
        Me._passwordLabel.Size = New System.Drawing.Size(80, 13)
        Me._passwordLabel.TabIndex = 11
        Me._passwordLabel.Text = "Password"
        Me._passwordLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        '_passwordTextBox
        '
        Me._passwordTextBox.Location = New System.Drawing.Point(420, 207)
        Me._passwordTextBox.Name = "_passwordTextBox"
        Me._passwordTextBox.Size = New System.Drawing.Size(220, 20)
        Me._passwordTextBox.TabIndex = 12
        Me._passwordTextBox.UseSystemPasswordChar = True
        '
        '_signInButton
        '
        Me._signInButton.Location = New System.Drawing.Point(470, 260)
        Me._signInButton.Name = "_signInButton"
        Me._signInButton.Size = New System.Drawing.Size(120, 32)
        Me._signInButton.TabIndex = 13
        Me._signInButton.Text = "Sign In"
        Me._signInButton.UseVisualStyleBackColor = True
        '
        '_refreshButton
        '
        Me._refreshButton.Location = New System.Drawing.Point(12, 494)
        Me._refreshButton.Name = "_refreshButton"
        Me._refreshButton.Size = New System.Drawing.Size(100, 30)
        Me._refreshButton.TabIndex = 1
        Me._refreshButton.Text = "Refresh"
        Me._refreshButton.UseVisualStyleBackColor = True
        '
        '_markReadButton
        '
        Me._markReadButton.Location = New System.Drawing.Point(118, 494)
        Me._markReadButton.Name = "_markReadButton"
        Me._markReadButton.Size = New System.Drawing.Size(150, 30)
        Me._markReadButton.TabIndex = 2
        Me._markReadButton.Text = "Mark as Read"
        Me._markReadButton.UseVisualStyleBackColor = True
        '
        '_markAllReadButton
        '
        Me._markAllReadButton.Location = New System.Drawing.Point(274, 494)
        Me._markAllReadButton.Name = "_markAllReadButton"
        Me._markAllReadButton.Size = New System.Drawing.Size(160, 30)
        Me._markAllReadButton.TabIndex = 3
        Me._markAllReadButton.Text = "Mark All as Read"
        Me._markAllReadButton.UseVisualStyleBackColor = True
        '
        '_signOutButton
        '
        Me._signOutButton.Location = New System.Drawing.Point(440, 494)
        Me._signOutButton.Name = "_signOutButton"
        Me._signOutButton.Size = New System.Drawing.Size(120, 30)
        Me._signOutButton.TabIndex = 4
        Me._signOutButton.Text = "Sign Out"
        Me._signOutButton.UseVisualStyleBackColor = True
        '
        '_closeButton
        '
        Me._closeButton.Location = New System.Drawing.Point(860, 494)
        Me._closeButton.Name = "_closeButton"
        Me._closeButton.Size = New System.Drawing.Size(80, 30)
        Me._closeButton.TabIndex = 5
        Me._closeButton.Text = "Close"
        Me._closeButton.UseVisualStyleBackColor = True
        '
        '_statusLabel
        '
        Me._statusLabel.Location = New System.Drawing.Point(12, 532)
        Me._statusLabel.Name = "_statusLabel"
        Me._statusLabel.Size = New System.Drawing.Size(928, 66)
        Me._statusLabel.TabIndex = 6
        Me._statusLabel.Text = ""
        '
        '_idColumn
        '
        Me._idColumn.HeaderText = "ID"
        Me._idColumn.MinimumWidth = 80
        Me._idColumn.Name = "_idColumn"
        Me._idColumn.ReadOnly = True
        Me._idColumn.Visible = False
        Me._idColumn.Width = 90
        '
        '_unreadColumn
        '
        Me._unreadColumn.HeaderText = "Unread"
        Me._unreadColumn.MinimumWidth = 50
        Me._unreadColumn.Name = "_unreadColumn"
        Me._unreadColumn.ReadOnly = True
        Me._unreadColumn.Width = 60
        '
        '_titleColumn
        '
        Me._titleColumn.HeaderText = "Title"
        Me._titleColumn.MinimumWidth = 120
        Me._titleColumn.Name = "_titleColumn"
        Me._titleColumn.ReadOnly = True
        Me._titleColumn.Width = 170
        '
        '_messageColumn
        '
        Me._messageColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me._messageColumn.HeaderText = "Message"
        Me._messageColumn.MinimumWidth = 180
        Me._messageColumn.Name = "_messageColumn"
        Me._messageColumn.ReadOnly = True
        '
        '_typeColumn
        '
        Me._typeColumn.HeaderText = "Type"
        Me._typeColumn.MinimumWidth = 70
        Me._typeColumn.Name = "_typeColumn"
        Me._typeColumn.ReadOnly = True
        Me._typeColumn.Width = 90
        '
        '_priorityColumn
        '
        Me._priorityColumn.HeaderText = "Priority"
        Me._priorityColumn.MinimumWidth = 70
        Me._priorityColumn.Name = "_priorityColumn"
        Me._priorityColumn.ReadOnly = True
        Me._priorityColumn.Width = 90
        '
        '_dateColumn
        '
        Me._dateColumn.HeaderText = "Date"
        Me._dateColumn.MinimumWidth = 120
        Me._dateColumn.Name = "_dateColumn"
        Me._dateColumn.ReadOnly = True
        Me._dateColumn.Width = 150
        '
        'NotificationsDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(952, 610)
        Me.Controls.Add(Me._statusLabel)
        Me.Controls.Add(Me._closeButton)
        Me.Controls.Add(Me._signOutButton)
        Me.Controls.Add(Me._markAllReadButton)
        Me.Controls.Add(Me._markReadButton)
        Me.Controls.Add(Me._refreshButton)
        Me.Controls.Add(Me._grid)
        Me.Controls.Add(Me._signInPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "NotificationsDialog"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.RightToLeftLayout = True
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Notifications"
        Me._signInPanel.ResumeLayout(False)
        Me._signInPanel.PerformLayout()
        CType(Me._grid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
