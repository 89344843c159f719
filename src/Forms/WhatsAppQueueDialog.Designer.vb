Namespace Forms
    Partial Class WhatsAppQueueDialog
        Inherits System.Windows.Forms.Form

        Friend WithEvents _grid As System.Windows.Forms.DataGridView
        Friend WithEvents _countsLabel As System.Windows.Forms.Label
        Friend WithEvents _refreshButton As System.Windows.Forms.Button
        Friend WithEvents _retryButton As System.Windows.Forms.Button
        Friend WithEvents _cancelButton As System.Windows.Forms.Button
        Friend WithEvents _pauseButton As System.Windows.Forms.Button
        Friend WithEvents _resumeButton As System.Windows.Forms.Button
        Friend WithEvents _clearAllButton As System.Windows.Forms.Button
        Friend WithEvents _closeButton As System.Windows.Forms.Button
        Friend WithEvents _idColumn As System.Windows.Forms.DataGridViewTextBoxColumn
        Friend WithEvents _phoneColumn As System.Windows.Forms.DataGridViewTextBoxColumn
        Friend WithEvents _messageColumn As System.Windows.Forms.DataGridViewTextBoxColumn
        Friend WithEvents _statusColumn As System.Windows.Forms.DataGridViewTextBoxColumn
        Friend WithEvents _attemptsColumn As System.Windows.Forms.DataGridViewTextBoxColumn
        Friend WithEvents _createdColumn As System.Windows.Forms.DataGridViewTextBoxColumn
        Friend WithEvents _lastAttemptColumn As System.Windows.Forms.DataGridViewTextBoxColumn
        Friend WithEvents _errorColumn As System.Windows.Forms.DataGridViewTextBoxColumn

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        Private components As System.ComponentModel.IContainer

        Private Sub InitializeComponent()
            Me._grid = New System.Windows.Forms.DataGridView()
            Me._countsLabel = New System.Windows.Forms.Label()
            Me._refreshButton = New System.Windows.Forms.Button()
            Me._retryButton = New System.Windows.Forms.Button()
            Me._cancelButton = New System.Windows.Forms.Button()
            Me._pauseButton = New System.Windows.Forms.Button()
            Me._resumeButton = New System.Windows.Forms.Button()
            Me._clearAllButton = New System.Windows.Forms.Button()
            Me._closeButton = New System.Windows.Forms.Button()
            Me._idColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
            Me._phoneColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
            Me._messageColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
            Me._statusColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
            Me._attemptsColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
            Me._createdColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
            Me._lastAttemptColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
            Me._errorColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
            CType(Me._grid, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            '_grid
            '
            Me._grid.AllowUserToAddRows = False
            Me._grid.AllowUserToDeleteRows = False
            Me._grid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
            Me._grid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me._idColumn, Me._phoneColumn, Me._messageColumn, Me._statusColumn, Me._attemptsColumn, Me._createdColumn, Me._lastAttemptColumn, Me._errorColumn})
            Me._grid.Dock = System.Windows.Forms.DockStyle.Top
            Me._grid.Location = New System.Drawing.Point(0, 0)
            Me._grid.MultiSelect = False
            Me._grid.Name = "_grid"
            Me._grid.ReadOnly = True
            Me._grid.RowHeadersVisible = False
            Me._grid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
            Me._grid.Size = New System.Drawing.Size(920, 400)
            Me._grid.TabIndex = 0
            '
            '_countsLabel
            '
            Me._countsLabel.Dock = System.Windows.Forms.DockStyle.Bottom
            Me._countsLabel.Location = New System.Drawing.Point(0, 536)
            Me._countsLabel.Name = "_countsLabel"
            Me._countsLabel.Padding = New System.Windows.Forms.Padding(8, 6, 0, 0)
            Me._countsLabel.Size = New System.Drawing.Size(920, 34)
            Me._countsLabel.TabIndex = 1
            Me._countsLabel.Text = "Pending=0 Processing=0 Sent=0 Failed=0 Cancelled=0 Paused=False"
            '
            '_refreshButton
            '
            Me._refreshButton.Location = New System.Drawing.Point(12, 412)
            Me._refreshButton.Name = "_refreshButton"
            Me._refreshButton.Size = New System.Drawing.Size(96, 30)
            Me._refreshButton.TabIndex = 2
            Me._refreshButton.Text = "تحديث"
            Me._refreshButton.UseVisualStyleBackColor = True
            '
            '_retryButton
            '
            Me._retryButton.Location = New System.Drawing.Point(116, 412)
            Me._retryButton.Name = "_retryButton"
            Me._retryButton.Size = New System.Drawing.Size(116, 30)
            Me._retryButton.TabIndex = 3
            Me._retryButton.Text = "إعادة محاولة"
            Me._retryButton.UseVisualStyleBackColor = True
            '
            '_cancelButton
            '
            Me._cancelButton.Location = New System.Drawing.Point(240, 412)
            Me._cancelButton.Name = "_cancelButton"
            Me._cancelButton.Size = New System.Drawing.Size(90, 30)
            Me._cancelButton.TabIndex = 4
            Me._cancelButton.Text = "إلغاء"
            Me._cancelButton.UseVisualStyleBackColor = True
            '
            '_pauseButton
            '
            Me._pauseButton.Location = New System.Drawing.Point(338, 412)
            Me._pauseButton.Name = "_pauseButton"
            Me._pauseButton.Size = New System.Drawing.Size(106, 30)
            Me._pauseButton.TabIndex = 5
            Me._pauseButton.Text = "إيقاف مؤقت"
            Me._pauseButton.UseVisualStyleBackColor = True
            '
            '_resumeButton
            '
            Me._resumeButton.Location = New System.Drawing.Point(452, 412)
            Me._resumeButton.Name = "_resumeButton"
            Me._resumeButton.Size = New System.Drawing.Size(90, 30)
            Me._resumeButton.TabIndex = 6
            Me._resumeButton.Text = "استئناف"
            Me._resumeButton.UseVisualStyleBackColor = True
            '
            '_clearAllButton
            '
            Me._clearAllButton.Location = New System.Drawing.Point(560, 412)
            Me._clearAllButton.Name = "_clearAllButton"
            Me._clearAllButton.Size = New System.Drawing.Size(136, 30)
            Me._clearAllButton.TabIndex = 7
            Me._clearAllButton.Text = "مسح جميع الرسائل"
            Me._clearAllButton.UseVisualStyleBackColor = True
            '
            '_closeButton
            '
            Me._closeButton.Location = New System.Drawing.Point(806, 412)
            Me._closeButton.Name = "_closeButton"
            Me._closeButton.Size = New System.Drawing.Size(96, 30)
            Me._closeButton.TabIndex = 8
            Me._closeButton.Text = "إغلاق"
            Me._closeButton.UseVisualStyleBackColor = True
            '
            '_idColumn
            '
            Me._idColumn.HeaderText = "المعرف"
            Me._idColumn.MinimumWidth = 110
            Me._idColumn.Name = "_idColumn"
            Me._idColumn.ReadOnly = True
            Me._idColumn.Visible = False
            Me._idColumn.Width = 130
            '
            '_phoneColumn
            '
            Me._phoneColumn.HeaderText = "الهاتف"
            Me._phoneColumn.MinimumWidth = 100
            Me._phoneColumn.Name = "_phoneColumn"
            Me._phoneColumn.ReadOnly = True
            Me._phoneColumn.Width = 130
            '
            '_messageColumn
            '
            Me._messageColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
            Me._messageColumn.HeaderText = "الرسالة"
            Me._messageColumn.MinimumWidth = 120
            Me._messageColumn.Name = "_messageColumn"
            Me._messageColumn.ReadOnly = True
            '
            '_statusColumn
            '
            Me._statusColumn.HeaderText = "الحالة"
            Me._statusColumn.MinimumWidth = 70
            Me._statusColumn.Name = "_statusColumn"
            Me._statusColumn.ReadOnly = True
            Me._statusColumn.Width = 90
            '
            '_attemptsColumn
            '
            Me._attemptsColumn.HeaderText = "المحاولات"
            Me._attemptsColumn.MinimumWidth = 60
            Me._attemptsColumn.Name = "_attemptsColumn"
            Me._attemptsColumn.ReadOnly = True
            Me._attemptsColumn.Width = 80
            '
            '_createdColumn
            '
            Me._createdColumn.HeaderText = "أنشئت"
            Me._createdColumn.MinimumWidth = 110
            Me._createdColumn.Name = "_createdColumn"
            Me._createdColumn.ReadOnly = True
            Me._createdColumn.Width = 140
            '
            '_lastAttemptColumn
            '
            Me._lastAttemptColumn.HeaderText = "آخر محاولة"
            Me._lastAttemptColumn.MinimumWidth = 110
            Me._lastAttemptColumn.Name = "_lastAttemptColumn"
            Me._lastAttemptColumn.ReadOnly = True
            Me._lastAttemptColumn.Width = 140
            '
            '_errorColumn
            '
            Me._errorColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
            Me._errorColumn.HeaderText = "الخطأ"
            Me._errorColumn.MinimumWidth = 120
            Me._errorColumn.Name = "_errorColumn"
            Me._errorColumn.ReadOnly = True
            '
            'WhatsAppQueueDialog
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.ClientSize = New System.Drawing.Size(920, 570)
            Me.Controls.Add(Me._grid)
            Me.Controls.Add(Me._countsLabel)
            Me.Controls.Add(Me._refreshButton)
            Me.Controls.Add(Me._retryButton)
            Me.Controls.Add(Me._cancelButton)
            Me.Controls.Add(Me._pauseButton)
            Me.Controls.Add(Me._resumeButton)
            Me.Controls.Add(Me._clearAllButton)
            Me.Controls.Add(Me._closeButton)
            Me.Name = "WhatsAppQueueDialog"
            Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
            Me.RightToLeftLayout = True
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.Text = "قائمة انتظار واتساب"
            CType(Me._grid, System.ComponentModel.ISupportInitialize).EndInit()
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
