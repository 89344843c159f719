' Shows the engine's WhatsApp message queue in a grid and lets the user retry, cancel, pause,
' resume or clear messages. The constructor builds the controls, applies the language, fills the
' grid once, then starts a two-second timer that calls RefreshQueue again. Each action button
' calls one engine method and then RefreshQueue, so the grid shows the result at once.
' RefreshQueue rebuilds every row and restores the previous selection by the item Id kept in each
' row's Tag. UpdateButtonStates then enables buttons from the queue status text and the selected
' row's status cell.
Imports TeltaDex.Agent.Core
Imports TeltaDex.Agent.Localization
Imports TeltaDex.Agent.Logging
Imports TeltaDex.Agent.WhatsApp

Namespace Forms
    ''' <summary>
    ''' Dialog for managing WhatsApp message queue.
    ''' </summary>
    Public NotInheritable Class WhatsAppQueueDialog
        Inherits Form

        ''' <summary>
        ''' Set once in the constructor, which throws on Nothing. It is the only source of queue
        ''' data and the only target of queue actions.
        ''' </summary>
        ReadOnly _engine As AgentEngine
        ReadOnly _refreshTimer As Timer

        Public Sub New(engine As AgentEngine)
            If engine Is Nothing Then
                Throw New ArgumentNullException(NameOf(engine))
            End If
            _engine = engine
            InitializeComponent()
            ' Both calls must follow InitializeComponent because they write to the controls it
            ' creates. The first fill happens before the timer starts, so the grid is not empty
            ' while the first two seconds pass.
            ApplyLanguage()
            RefreshQueue()

            ' Auto-refresh every 2 seconds
            _refreshTimer = New Timer()
            _refreshTimer.Interval = 2000
            ' The Tick event with Interval and Start is the Windows Forms timer, which raises Tick
            ' on the UI thread, so RefreshQueue can touch the grid directly.
            AddHandler _refreshTimer.Tick, Sub(s, e) RefreshQueue()
            _refreshTimer.Start()
        End Sub

        Private Sub ApplyLanguage()
            Me.Text = UILanguage.Text("قائمة انتظار واتساب", "WhatsApp Queue")
            Me._refreshButton.Text = UILanguage.Text("تحديث", "Refresh")
            Me._retryButton.Text = UILanguage.Text("إعادة محاولة", "Retry")
            Me._cancelButton.Text = UILanguage.Text("إلغاء", "Cancel")
            Me._pauseButton.Text = UILanguage.Text("إيقاف مؤقت", "Pause")
            Me._resumeButton.Text = UILanguage.Text("استئناف", "Resume")
            Me._clearAllButton.Text = UILanguage.Text("مسح جميع الرسائل", "Clear All")
            Me._closeButton.Text = UILanguage.Text("إغلاق", "Close")
            Me._idColumn.HeaderText = UILanguage.Text("المعرف", "ID")
            Me._phoneColumn.HeaderText = UILanguage.Text("الهاتف", "Phone")
            Me._messageColumn.HeaderText = UILanguage.Text("الرسالة", "Message")
            Me._statusColumn.HeaderText = UILanguage.Text("الحالة", "Status")
            Me._attemptsColumn.HeaderText = UILanguage.Text("المحاولات", "Attempts")
            Me._createdColumn.HeaderText = UILanguage.Text("أنشئت", "Created")
            Me._lastAttemptColumn.HeaderText = UILanguage.Text("آخر محاولة", "Last Attempt")
            Me._errorColumn.HeaderText = UILanguage.Text("الخطأ", "Error")
            ApplyUiDirection()
        End Sub

        Private Sub ApplyUiDirection()
            If UILanguage.IsArabic Then
                ' RightToLeftLayout only mirrors the form when RightToLeft is Yes, so the two are
                ' always set together.
                Me.RightToLeft = RightToLeft.Yes
                Me.RightToLeftLayout = True
            Else
                Me.RightToLeft = RightToLeft.No
                Me.RightToLeftLayout = False
            End If
        End Sub

        Public Sub RefreshQueue()
            If _engine Is Nothing Then
                Return
            End If

            Try
                ' The selection is read before Rows.Clear, because clearing the rows discards it.
                Dim selectedId = GetSelectedItemId()
                Dim items = _engine.GetWhatsAppQueueItems()
                Dim status = _engine.GetWhatsAppQueueStatus()

                _grid.SuspendLayout()
                _grid.Rows.Clear()

                For Each item In items
                    ' Date.MinValue counts as unset and shows as blank. Real times are converted
                    ' to local time before formatting.
                    Dim createdText As String = If(item.CreatedAt <> Date.MinValue, item.CreatedAt.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss"), String.Empty)
                    Dim lastAttemptText As String = If(item.LastAttemptAt.HasValue, item.LastAttemptAt.Value.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss"), String.Empty)

                    ' Values must stay in grid column order. GetSelectedStatus later reads the
                    ' status cell by the column name "_statusColumn".
                    Dim rowIndex = _grid.Rows.Add(New Object() {
                        item.Id.ToString(),
                        MaskPhone(item.PhoneNumber),
                        item.Message,
                        item.State.ToString(),
                        item.AttemptCount.ToString(),
                        createdText,
                        lastAttemptText,
                        If(item.LastError, String.Empty)
                    })

                    Dim row = _grid.Rows(rowIndex)
                    ' The Guid stored in Tag is what GetSelectedItemId reads back; the Id text in
                    ' the first cell is for display only.
                    row.Tag = item.Id

                    If selectedId.HasValue AndAlso item.Id = selectedId.Value Then
                        row.Selected = True
                    End If
                Next

                _grid.ResumeLayout()

                ' A Nothing status is passed on as an empty string.
                _countsLabel.Text = UILanguage.QueueStatusText(If(status, String.Empty))

                ' This runs after the rows are rebuilt, so the buttons match the restored
                ' selection.
                UpdateButtonStates()

            Catch ex As Exception
                ' Errors are logged and not rethrown, so the timer keeps trying on later ticks.
                AgentLogger.LogException("Failed to refresh WhatsApp queue dialog.", ex)
            End Try
        End Sub

        Private Sub UpdateButtonStates()
            Dim status = _engine.GetWhatsAppQueueStatus()
            ' Paused is detected by the case-sensitive substring "Paused=True" in the status text.
            ' A Nothing status counts as not paused, which leaves Pause enabled.
            Dim paused As Boolean = status IsNot Nothing AndAlso status.Contains("Paused=True")
            _pauseButton.Enabled = Not paused
            _resumeButton.Enabled = paused

            Dim selectedStatus = GetSelectedStatus()
            ' The status cell holds State.ToString(). Retry is enabled only for Failed, and Cancel
            ' for Pending or Failed. With no selection the status is empty, so both stay disabled.
            _retryButton.Enabled = String.Equals(selectedStatus, "Failed", StringComparison.OrdinalIgnoreCase)
            _cancelButton.Enabled = String.Equals(selectedStatus, "Pending", StringComparison.OrdinalIgnoreCase) OrElse
                                    String.Equals(selectedStatus, "Failed", StringComparison.OrdinalIgnoreCase)
        End Sub

        Private Function GetSelectedItemId() As Guid?
            If _grid.SelectedRows.Count = 0 Then
                Return Nothing
            End If
            ' Only the first selected row is used, even when several are selected.
            Dim row = _grid.SelectedRows(0)
            Dim value As Object = row.Tag
            If value Is Nothing OrElse Not TypeOf value Is Guid Then
                Return Nothing
            End If
            Return CType(value, Guid)
        End Function

        Private Function GetSelectedStatus() As String
            If _grid.SelectedRows.Count = 0 Then
                Return String.Empty
            End If
            Dim row = _grid.SelectedRows(0)
            Dim obj = row.Cells("_statusColumn").Value
            Return If(Convert.ToString(obj), String.Empty)
        End Function

        Private Shared Function MaskPhone(phoneNumber As String) As String
            If String.IsNullOrWhiteSpace(phoneNumber) Then
                Return String.Empty
            End If
            ' Every non-digit is dropped, so "+966 50 123 4567" becomes "966501234567". That gives
            ' lead "966", tail "67" and 7 stars: "966*******67".
            Dim digits = New String(phoneNumber.Where(Function(c As Char) Char.IsDigit(c)).ToArray())
            ' Four or fewer digits, including none, all give the same fixed "****".
            If digits.Length <= 4 Then
                Return "****"
            End If
            ' With five digits, leadLength is 3 and maskLength is 0, so "12345" comes back whole.
            ' Six digits give "123*56".
            Dim leadLength As Integer = Math.Min(3, digits.Length - 2)
            Dim lead = digits.Substring(0, leadLength)
            Dim tail = digits.Substring(digits.Length - 2, 2)
            Dim maskLength As Integer = digits.Length - leadLength - 2
            Return lead & New String("*"c, maskLength) & tail
        End Function

        Private Sub OnRefreshClicked(sender As Object, e As EventArgs) Handles _refreshButton.Click
            RefreshQueue()
        End Sub

        Private Sub OnRetryClicked(sender As Object, e As EventArgs) Handles _retryButton.Click
            Dim itemId = GetSelectedItemId()
            If itemId.HasValue Then
                _engine.RetryWhatsAppMessage(itemId.Value)
                RefreshQueue()
            End If
        End Sub

        Private Sub OnCancelClicked(sender As Object, e As EventArgs) Handles _cancelButton.Click
            Dim itemId = GetSelectedItemId()
            If itemId.HasValue Then
                _engine.CancelWhatsAppMessage(itemId.Value)
                RefreshQueue()
            End If
        End Sub

        Private Sub OnPauseClicked(sender As Object, e As EventArgs) Handles _pauseButton.Click
            _engine.PauseWhatsAppQueue()
            RefreshQueue()
        End Sub

        Private Sub OnResumeClicked(sender As Object, e As EventArgs) Handles _resumeButton.Click
            _engine.ResumeWhatsAppQueue()
            RefreshQueue()
        End Sub

        Private Sub OnClearAllClicked(sender As Object, e As EventArgs) Handles _clearAllButton.Click
            ' Button2 (No) is the default, so pressing Enter does not clear the queue.
            Dim confirmResult = MessageBox.Show(Me, UILanguage.Text("هل أنت متأكد من مسح جميع الرسائل؟", "Are you sure you want to clear all messages?"),
                                                Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            If confirmResult <> DialogResult.Yes Then
                Return
            End If

            _engine.ClearWhatsAppQueueHistory()
            RefreshQueue()
        End Sub

        Private Sub OnCloseClicked(sender As Object, e As EventArgs) Handles _closeButton.Click
            Me.Close()
        End Sub

        Private Sub OnGridSelectionChanged(sender As Object, e As EventArgs) Handles _grid.SelectionChanged
            ' This event also fires while RefreshQueue clears and adds rows, so the buttons are
            ' re-evaluated during the rebuild as well.
            UpdateButtonStates()
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            ' Stopping and disposing the timer here keeps later ticks from refreshing a closed
            ' form.
            If _refreshTimer IsNot Nothing Then
                _refreshTimer.Stop()
                _refreshTimer.Dispose()
            End If
            MyBase.OnFormClosed(e)
        End Sub
    End Class
End Namespace
