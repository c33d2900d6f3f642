' A generic list page that wires injected data delegates to a search bar, a grid, an empty-state
' overlay, a selection preview and action buttons. RefreshData is the central path: it snapshots
' the filters and the selection on the UI thread, runs the reader on a worker thread, rebinds the
' grid, restores the selection and scroll position, and then updates the empty state and footer.
' _loadVersion discards results from superseded or post-dispose loads. While a load or archive
' runs, _loading disables the actions. UpdateSelectionActions recomputes button states and the
' preview whenever the selection or the loading state changes. Edit and archive call their
' delegates and then refresh, and a new record is found by comparing row ids before and after the
' save.
Imports System.Linq
Imports System.Drawing
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports RentalManager.Common
Imports RentalManager.App.Forms

Namespace Controls
    Public NotInheritable Class ManagementPage
        Inherits UserControl
        ''' <summary>
        ''' Receives the trimmed search text and the include-archived flag and returns the table
        ''' bound to the grid; it is invoked on a thread-pool thread, so it must not touch controls.
        ''' </summary>
        Private ReadOnly _reader As Func(Of String, Boolean, DataTable)
        ''' <summary>
        ''' Receives the owner window and a record id, where 0 means a new record; True means
        ''' something was saved and triggers a refresh. When Nothing, the add, edit and empty-state
        ''' add actions are hidden or disabled.
        ''' </summary>
        Private ReadOnly _editor As Func(Of System.Windows.Forms.IWin32Window, Long, Boolean)
        ''' <summary>
        ''' Receives the id, the row version and the target archived state (True archives, False
        ''' restores); it runs on a worker thread behind a ProgressDialog.
        ''' </summary>
        Private ReadOnly _archiver As Action(Of Long, Long, Boolean)
        ''' <summary>
        ''' Maps a record id to a change-log table that is shown in a modal grid and disposed when
        ''' that dialog closes.
        ''' </summary>
        Private ReadOnly _history As Func(Of Long, DataTable)
        Private ReadOnly _search As System.Windows.Forms.TextBox
        Private ReadOnly _includeArchived As System.Windows.Forms.CheckBox
        Private ReadOnly _grid As DataGridView
        Private ReadOnly _count As Label
        Private ReadOnly _feedback As Label
        Private ReadOnly _empty As System.Windows.Forms.TableLayoutPanel
        Private ReadOnly _emptyTitle As Label
        Private ReadOnly _emptyDetail As Label
        Private ReadOnly _emptyAction As Button
        Private ReadOnly _addButton As Button
        Private ReadOnly _editButton As Button
        Private ReadOnly _archiveButton As Button
        Private ReadOnly _historyButton As Button
        Private ReadOnly _previewPanel As UI.SurfacePanel
        Private ReadOnly _previewFields As TableLayoutPanel
        Private ReadOnly _previewTitle As Label
        Private ReadOnly _listSplit As TableLayoutPanel
        Private ReadOnly _addCaption As String
        ''' <summary>
        ''' Incremented by each RefreshData and by Dispose; a load keeps its result only if its
        ''' captured number still matches. Example: refresh A takes 1 and refresh B takes 2, so when
        ''' A finishes, 1 &lt;&gt; 2 and A's table is disposed while B's is kept.
        ''' </summary>
        Private _loadVersion As Integer
        ''' <summary>
        ''' True during a load or an archive operation; it disables the buttons and makes
        ''' EditRecord, ArchiveSelected and ShowHistory return early.
        ''' </summary>
        Private _loading As Boolean
        ''' <summary>
        ''' Re-entrancy guard, because changing the preview column width or visibility can resize
        ''' the surface and raise SizeChanged, which calls UpdatePreviewLayout again.
        ''' </summary>
        Private _previewArranging As Boolean
        ''' <summary>
        ''' Set while code resets the archived checkbox so its CheckedChanged handler does not start
        ''' a second refresh.
        ''' </summary>
        Private _suppressFilterEvents As Boolean
        ''' <summary>
        ''' Set after a successful new-record save; the next RefreshData consumes it to select the
        ''' row whose id was not in the previous table.
        ''' </summary>
        Private _pendingNewSelection As Boolean
        ''' <summary>
        ''' Search text of the last successful load, not the live textbox; the empty-state button
        ''' and messages use it to choose between clearing the search and adding a record.
        ''' </summary>
        Private _queryApplied As String = ""

        Public Sub New(title As String, description As String, reader As Func(Of String, Boolean, DataTable),
                       Optional editor As Func(Of System.Windows.Forms.IWin32Window, Long, Boolean) = Nothing,
                       Optional archiver As Action(Of Long, Long, Boolean) = Nothing,
                       Optional history As Func(Of Long, DataTable) = Nothing,
                       Optional canShowArchived As Boolean = False,
                       Optional addCaption As String = "신규 등록",
                       Optional editCaption As String = "선택 항목 수정")
            _reader = reader
            _editor = editor
            _archiver = archiver
            _history = history
            _addCaption = addCaption

            AutoScaleDimensions = New SizeF(96.0F, 96.0F)
            AutoScaleMode = AutoScaleMode.Dpi
            Dock = DockStyle.Fill
            BackColor = UI.UiTheme.Canvas
            Padding = New Padding(24, 20, 24, 16)

            ' Four auto-sized rows (header, description, search, actions), then one percent row so
            ' the grid takes the remaining height, then the auto-sized footer.
            Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 6}
            root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            For index = 0 To 3
                root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            Next
            root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            root.RowStyles.Add(New RowStyle(SizeType.AutoSize))

            Dim headerRow As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True, .ColumnCount = 2, .Margin = New Padding(0)}
            headerRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            headerRow.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            Dim titleLabel = UI.UiTheme.Label(title, 21, True)
            titleLabel.Margin = New Padding(0, 4, 24, 6)
            headerRow.Controls.Add(titleLabel, 0, 0)

            _addButton = UI.UiTheme.Button(addCaption, True)
            UI.UiTheme.SetGlyph(_addButton, UI.UiGlyph.Plus)
            ' Passing 0 to EditRecord opens the editor for a new record.
            _addButton.Visible = editor IsNot Nothing
            AddHandler _addButton.Click, Sub(sender, e) EditRecord(0)
            headerRow.Controls.Add(_addButton, 1, 0)
            root.Controls.Add(headerRow, 0, 0)

            Dim descriptionLabel = UI.UiTheme.WrappedLabel(description, 10, False)
            descriptionLabel.ForeColor = UI.UiTheme.Muted
            descriptionLabel.MaximumSize = New Size(850, 0)
            root.Controls.Add(descriptionLabel, 0, 1)

            Dim searchRow = UI.UiTheme.Actions()
            Dim searchLabel = UI.UiTheme.Label("검색", 10, True)
            searchLabel.Margin = New Padding(0, 10, 10, 4)
            _search = New UI.CueTextBox() With {.MaxLength = 100, .Dock = DockStyle.Fill, .BorderStyle = BorderStyle.None, .AccessibleName = title & " 검색어", .Cue = "이름이나 번호의 일부를 입력하세요"}
            Dim searchField = New UI.InputSurface() With {.LogicalPreferredWidth = 300, .Width = 300, .Height = 44, .Margin = New Padding(0, 4, 10, 4)}
            searchField.SetContent(_search, Nothing)
            ' Even when hidden, its Checked value is still passed to the reader on every refresh.
            _includeArchived = New CheckBox() With {.Text = "보관 자료도 보기", .Visible = canShowArchived, .AutoSize = True, .Margin = New Padding(4, 11, 12, 6)}
            Dim searchButton = UI.UiTheme.Button("검색", False)
            Dim resetButton = UI.UiTheme.Button("조건 지우기", False)
            UI.UiTheme.SetGlyph(searchButton, UI.UiGlyph.Search)
            DirectCast(resetButton, UI.SoftButton).ShowOutline = False
            searchRow.Controls.AddRange(New Control() {searchField, searchButton, resetButton, _includeArchived})
            root.Controls.Add(searchRow, 0, 2)

            Dim actionRow = UI.UiTheme.Actions()
            _editButton = UI.UiTheme.Button(editCaption, False)
            _editButton.Visible = editor IsNot Nothing
            _archiveButton = UI.UiTheme.Button("보관하기", False)
            _archiveButton.Visible = archiver IsNot Nothing
            _historyButton = UI.UiTheme.Button("변경 이력", False)
            _historyButton.Visible = history IsNot Nothing
            Dim refreshButton = UI.UiTheme.Button("새로고침 (F5)", False)
            AddHandler _editButton.Click, Sub(sender, e) EditSelected()
            AddHandler _archiveButton.Click, AddressOf ArchiveSelected
            AddHandler _historyButton.Click, AddressOf ShowHistory
            AddHandler refreshButton.Click, Sub(sender, e) RefreshData()
            UI.UiTheme.SetGlyph(_editButton, UI.UiGlyph.Document)
            UI.UiTheme.SetGlyph(_archiveButton, UI.UiGlyph.Folder)
            UI.UiTheme.SetGlyph(_historyButton, UI.UiGlyph.Clock)
            UI.UiTheme.SetGlyph(refreshButton, UI.UiGlyph.Refresh)
            For Each actionButton In New Button() {_editButton, _archiveButton, _historyButton, refreshButton}
                DirectCast(actionButton, UI.SoftButton).ShowOutline = False
                actionButton.Font = New Font(Font.FontFamily, 9.5F)
            Next
            actionRow.Controls.AddRange(New Control() {_editButton, _archiveButton, _historyButton, refreshButton})
            root.Controls.Add(actionRow, 0, 3)

            Dim gridSurface As New UI.SurfacePanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(14), .Margin = New Padding(0, 10, 0, 8)}
            _listSplit = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = New Padding(0), .BackColor = Color.White}
            _listSplit.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            ' The preview column starts at zero width; UpdatePreviewLayout widens it only when the
            ' preview fits.
            _listSplit.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 0))
            _listSplit.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            Dim listArea As New Panel() With {.Dock = DockStyle.Fill, .Margin = New Padding(0), .BackColor = Color.White}
            _grid = UI.UiTheme.Grid()
            _grid.AllowUserToOrderColumns = True
            listArea.Controls.Add(_grid)
            _empty = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .ColumnCount = 1, .Padding = New Padding(28), .BackColor = Color.White}
            _empty.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            _emptyTitle = UI.UiTheme.Label("목록을 준비하고 있습니다", 16, True)
            _emptyDetail = UI.UiTheme.Label("잠시만 기다려 주세요.", 10, False)
            _emptyDetail.ForeColor = UI.UiTheme.Muted
            _emptyDetail.MaximumSize = New Size(660, 0)
            _emptyAction = UI.UiTheme.Button(addCaption, True)
            ' Its behaviour follows _queryApplied, so after a search with no results it clears the
            ' filters, and on a truly empty list it opens the editor for a new record; RefreshData
            ' sets the matching caption.
            AddHandler _emptyAction.Click,
                Sub(sender, e)
                    If _queryApplied <> "" Then
                        ResetSearch()
                    Else
                        EditRecord(0)
                    End If
                End Sub
            ' The two 50% rows around four auto-sized rows center the badge, title, detail and
            ' button vertically.
            _empty.RowCount = 6
            _empty.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
            For emptyRow = 1 To 4
                _empty.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            Next
            _empty.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
            Dim emptyBadge As New UI.IconBadge() With {.Glyph = UI.UiGlyph.Folder, .Size = New System.Drawing.Size(56, 56), .Anchor = AnchorStyles.None, .Margin = New Padding(0, 0, 0, 14)}
            _emptyTitle.Anchor = AnchorStyles.None
            _emptyDetail.Anchor = AnchorStyles.None
            _emptyAction.Anchor = AnchorStyles.None
            _emptyTitle.TextAlign = ContentAlignment.MiddleCenter
            _emptyDetail.TextAlign = ContentAlignment.MiddleCenter
            _empty.Controls.Add(emptyBadge, 0, 1)
            _empty.Controls.Add(_emptyTitle, 0, 2)
            _empty.Controls.Add(_emptyDetail, 0, 3)
            _empty.Controls.Add(_emptyAction, 0, 4)
            listArea.Controls.Add(_empty)
            _listSplit.Controls.Add(listArea, 0, 0)

            _previewPanel = New UI.SurfacePanel() With {
                .Dock = DockStyle.Fill,
                .Name = "SelectionPreview",
                .Shadow = False,
                .SurfaceColor = Color.FromArgb(248, 251, 255),
                .Margin = New Padding(12, 0, 0, 0),
                .Padding = New Padding(16),
                .AutoScroll = True
            }
            Dim previewStack = UI.UiTheme.Stack(0)
            previewStack.Controls.Add(New UI.IconBadge() With {.Glyph = UI.UiGlyph.Document, .Size = New Size(38, 38), .Margin = New Padding(0, 0, 0, 12)})
            previewStack.Controls.Add(UI.UiTheme.Label("선택 항목 미리보기", 8.5F, False))
            _previewTitle = UI.UiTheme.WrappedLabel("자료를 선택해 주세요", 12, True)
            _previewTitle.Dock = DockStyle.Top
            previewStack.Controls.Add(_previewTitle)
            _previewFields = UI.UiTheme.Stack(0)
            previewStack.Controls.Add(_previewFields)
            _previewPanel.Controls.Add(previewStack)
            _listSplit.Controls.Add(_previewPanel, 1, 0)
            gridSurface.Controls.Add(_listSplit)
            ' On each resize, preview visibility is recomputed and the empty-state texts wrap to
            ' the list width minus 70, never narrower than 150.
            AddHandler gridSurface.SizeChanged,
                Sub(sender, e)
                    UpdatePreviewLayout()
                    _emptyDetail.MaximumSize = New Size(Math.Max(150, listArea.Width - 70), 0)
                    _emptyTitle.MaximumSize = New Size(Math.Max(150, listArea.Width - 70), 0)
                End Sub
            ' The overlay starts above the grid, showing the preparing message until the first
            ' load decides whether it stays.
            _empty.BringToFront()
            root.Controls.Add(gridSurface, 0, 4)

            Dim footer As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True, .ColumnCount = 1}
            footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            _count = UI.UiTheme.WrappedLabel("", 9, False)
            _feedback = UI.UiTheme.WrappedLabel("", 9, False)
            _feedback.ForeColor = UI.UiTheme.Accent
            footer.Controls.Add(_count)
            footer.Controls.Add(_feedback)
            root.Controls.Add(footer, 0, 5)
            Controls.Add(root)

            AddHandler searchButton.Click, Sub(sender, e) RefreshData()
            AddHandler resetButton.Click, Sub(sender, e) ResetSearch()
            ' Toggling the checkbox refreshes immediately unless code is changing it under
            ' _suppressFilterEvents.
            AddHandler _includeArchived.CheckedChanged, Sub(sender, e)
                                                            If Not _suppressFilterEvents Then RefreshData()
                                                        End Sub
            AddHandler _search.KeyDown,
                Sub(sender As Object, e As KeyEventArgs)
                    If e.KeyCode = Keys.Enter Then
                        e.SuppressKeyPress = True
                        RefreshData()
                    End If
                End Sub
            AddHandler _grid.SelectionChanged, Sub(sender, e) UpdateSelectionActions()
            AddHandler _grid.CurrentCellChanged, Sub(sender, e) UpdateSelectionActions()
            AddHandler _grid.DataBindingComplete, Sub(sender, e) UpdateSelectionActions()
            ' A RowIndex of -1 is the header row, so double-clicking a column header does not open
            ' a record.
            AddHandler _grid.CellDoubleClick, Sub(sender, e)
                                                  If e.RowIndex >= 0 Then EditSelected()
                                              End Sub
            AddHandler _grid.KeyDown,
                Sub(sender As Object, e As KeyEventArgs)
                    ' Relying on the edit button's Enabled state applies the same rules as the
                    ' button: there must be a selection, no load may be running, and archived rows
                    ' are excluded.
                    If e.KeyCode = Keys.Enter AndAlso _editButton.Enabled Then
                        e.SuppressKeyPress = True
                        EditSelected()
                    End If
                End Sub
            ' The first load waits for Load so that it runs once the control has a handle and a
            ' parent form.
            AddHandler Load, Sub(sender, e) RefreshData()
            AddHandler Resize,
                Sub(sender, e)
                    ' Width minus the 48 pixels of horizontal padding minus 40, floored at 220;
                    ' for example, a width of 1000 gives 912.
                    Dim bodyWidth = Math.Max(220, Width - Padding.Horizontal - 40)
                    descriptionLabel.MaximumSize = New Size(bodyWidth, 0)
                    _feedback.MaximumSize = New Size(bodyWidth, 0)
                    _emptyDetail.MaximumSize = New Size(Math.Max(180, bodyWidth - 50), 0)
                End Sub
            ' With no rows bound yet, this disables the selection actions and shows the preview's
            ' placeholder.
            UpdateSelectionActions()
        End Sub

        ''' <summary>
        ''' The flag stops unchecking from triggering its own refresh, so exactly one RefreshData
        ''' runs with both filters cleared.
        ''' </summary>
        Private Sub ResetSearch()
            _suppressFilterEvents = True
            _search.Clear()
            _includeArchived.Checked = False
            _suppressFilterEvents = False
            RefreshData()
            _search.Focus()
        End Sub

        Private Function CurrentRow() As DataRowView
            ' Nothing when there is no current row or its bound item is not a DataRowView.
            Return TryCast(_grid.CurrentRow?.DataBoundItem, DataRowView)
        End Function

        ''' <summary>
        ''' Returns 0 when nothing is selected or the table has no Id column; callers treat 0 as no
        ''' selection.
        ''' </summary>
        Private Function CurrentId() As Long
            Dim row = CurrentRow()
            Return If(row IsNot Nothing AndAlso row.Row.Table.Columns.Contains("Id"), Convert.ToInt64(row("Id")), 0L)
        End Function

        ''' <summary>
        ''' A row counts as archived only if an Archived column exists and its value converts to a
        ''' nonzero number.
        ''' </summary>
        Private Shared Function IsArchived(row As DataRowView) As Boolean
            Return row IsNot Nothing AndAlso row.Row.Table.Columns.Contains("Archived") AndAlso Convert.ToInt64(row("Archived")) <> 0
        End Function

        ''' <summary>
        ''' Runs on selection, current-cell and binding events and around every load. Archived rows
        ''' keep the archive button enabled, with its caption switched to restore, but the edit
        ''' button is disabled for them.
        ''' </summary>
        Private Sub UpdateSelectionActions()
            ' Grid events can still fire while the control is being torn down, so this method
            ' returns instead of touching disposed controls.
            If IsDisposed OrElse Disposing OrElse _grid Is Nothing Then Return
            Dim row = CurrentRow()
            Dim hasSelection = row IsNot Nothing AndAlso Not _loading
            _addButton.Enabled = Not _loading
            _editButton.Enabled = hasSelection AndAlso _editor IsNot Nothing AndAlso Not IsArchived(row)
            _archiveButton.Enabled = hasSelection AndAlso _archiver IsNot Nothing
            _archiveButton.Text = If(IsArchived(row), "보관 해제", "보관하기")
            _historyButton.Enabled = hasSelection AndAlso _history IsNot Nothing
            UpdatePreview(row)
            UpdatePreviewLayout()
        End Sub

        Private Sub UpdatePreviewLayout()
            If _previewArranging OrElse _previewPanel Is Nothing OrElse _listSplit Is Nothing OrElse _grid Is Nothing Then Return
            _previewArranging = True
            Try
                ' The preview appears only when there are rows and the page is at least 1040
                ' logical pixels wide, scaled for DPI; it is then 280 scaled pixels wide.
                Dim showPreview = _grid.Rows.Count > 0 AndAlso Width >= UI.UiTheme.Scale(Me, 1040)
                Dim previewWidth = If(showPreview, UI.UiTheme.Scale(Me, 280), 0)
                ' Each assignment happens only when the value changes, which avoids needless
                ' relayout and further SizeChanged events.
                If _previewPanel.Visible <> showPreview Then _previewPanel.Visible = showPreview
                If _listSplit.ColumnStyles(1).Width <> previewWidth Then _listSplit.ColumnStyles(1).Width = previewWidth
            Finally
                _previewArranging = False
            End Try
        End Sub

        ''' <summary>
        ''' Rebuilds the preview labels from the current row, or shows the placeholder when no row
        ''' is selected.
        ''' </summary>
        Private Sub UpdatePreview(row As DataRowView)
            If _previewFields Is Nothing Then Return
            _previewFields.SuspendLayout()
            Try
                ' The old labels are removed and disposed one by one, because removing a control
                ' from its container does not dispose it.
                While _previewFields.Controls.Count > 0
                    Dim oldControl = _previewFields.Controls(0)
                    _previewFields.Controls.Remove(oldControl)
                    oldControl.Dispose()
                End While
                If row Is Nothing Then
                    _previewTitle.Text = "자료를 선택해 주세요"
                    Dim instruction = UI.UiTheme.Label("목록에서 한 줄을 누르면" & Environment.NewLine & "주요 정보를 바로 확인할 수 있어요.", 9, False)
                    instruction.MaximumSize = New Size(UI.UiTheme.Scale(Me, 190), 0)
                    instruction.ForeColor = UI.UiTheme.Muted
                    _previewFields.Controls.Add(instruction)
                    Return
                End If
                Dim name = "선택한 자료"
                ' The first of these columns present in the table, in this priority order,
                ' supplies the heading; otherwise the generic caption stays.
                For Each titleColumn In New String() {"고객명", "상품명", "이름", "정책명", "카테고리명", "내용"}
                    If row.Row.Table.Columns.Contains(titleColumn) Then
                        name = Convert.ToString(row(titleColumn))
                        Exit For
                    End If
                Next
                _previewTitle.Text = name
                _previewTitle.AccessibleDescription = name
                Dim shownFields = 0
                For Each column As DataColumn In row.Row.Table.Columns
                    ' Internal columns are skipped; the rest appear in table column order, up to
                    ' nine fields.
                    If column.ColumnName = "Id" OrElse column.ColumnName = "RowVersion" OrElse column.ColumnName = "Archived" Then Continue For
                    Dim caption = UI.UiTheme.Label(column.ColumnName, 8, False)
                    caption.ForeColor = UI.UiTheme.Muted
                    caption.Margin = New Padding(0, 8, 0, 2)
                    ' Both DBNull and empty text display as a dash.
                    Dim valueText = If(row(column.ColumnName) Is DBNull.Value, "—", Convert.ToString(row(column.ColumnName)))
                    If valueText.Length = 0 Then valueText = "—"
                    ' Columns whose names end in 일시 are converted to local display time; if the
                    ' text cannot be parsed, the FormatException is swallowed and the raw value is
                    ' shown.
                    If column.ColumnName.EndsWith("일시", StringComparison.Ordinal) AndAlso valueText <> "—" Then
                        Try
                            valueText = DbTime.ToLocalDisplay(valueText)
                        Catch ex As FormatException
                        End Try
                    End If
                    Dim value = UI.UiTheme.WrappedLabel(valueText, 9, False)
                    value.Dock = DockStyle.Top
                    value.AccessibleDescription = valueText
                    _previewFields.Controls.Add(caption)
                    _previewFields.Controls.Add(value)
                    shownFields += 1
                    If shownFields >= 9 Then Exit For
                Next
            Finally
                ' ResumeLayout(True) lays out once after all the labels are swapped instead of
                ' after each addition.
                _previewFields.ResumeLayout(True)
            End Try
        End Sub

        ''' <summary>
        ''' Gated on the edit button so that double-click, Enter and the button all follow one
        ''' enable rule.
        ''' </summary>
        Private Sub EditSelected()
            If _editButton.Enabled Then EditRecord(CurrentId())
        End Sub

        ''' <summary>
        ''' Public entry point, also used by Ctrl+N; it does nothing while a load is running because
        ''' the add button is disabled then.
        ''' </summary>
        Public Sub CreateNewRecord()
            If _addButton.Enabled AndAlso _editor IsNot Nothing Then EditRecord(0)
        End Sub

        ''' <summary>
        ''' Opens the editor modally and refreshes only when it reports a save. Exceptions from the
        ''' editor are shown through UiErrors and leave the list as it was.
        ''' </summary>
        Private Sub EditRecord(id As Long)
            If _editor Is Nothing OrElse _loading Then Return
            Try
                If _editor(FindForm(), id) Then
                    ' Only new records are auto-selected after the refresh; edits keep the
                    ' previously selected id.
                    _pendingNewSelection = id = 0
                    ' After a new record is saved, the filters are cleared so the new row can
                    ' appear. Clearing the textbox starts no refresh, and the checkbox change is
                    ' suppressed, so only the RefreshData below runs.
                    If id = 0 AndAlso (_search.Text <> "" OrElse _includeArchived.Checked) Then
                        _search.Clear()
                        _suppressFilterEvents = True
                        _includeArchived.Checked = False
                        _suppressFilterEvents = False
                    End If
                    RefreshData("저장했습니다. 목록에 반영된 내용을 확인하세요.")
                End If
            Catch ex As Exception
                UI.UiErrors.Show(Me, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Toggles the archived state of the current row after confirmation, running the archiver
        ''' under a progress dialog.
        ''' </summary>
        Private Sub ArchiveSelected(sender As Object, e As EventArgs)
            Dim row = CurrentRow()
            If row Is Nothing OrElse _archiver Is Nothing OrElse _loading Then Return
            ' The target state is the inverse of the current one: an unarchived row is archived,
            ' and an archived row is restored.
            Dim archived = Not IsArchived(row)
            Dim name = "선택한 자료"
            For Each titleColumn In New String() {"고객명", "상품명", "이름"}
                If row.Row.Table.Columns.Contains(titleColumn) Then
                    name = Convert.ToString(row(titleColumn))
                    Exit For
                End If
            Next
            ' The default button is No, and any answer other than Yes cancels without side
            ' effects.
            If MessageBox.Show(Me,
                               "[" & name & "]" & Environment.NewLine &
                               If(archived,
                                  "보관하면 기본 목록에서 숨겨집니다. 삭제되지 않으며 보관 해제로 되돌릴 수 있습니다.",
                                  "보관을 해제하고 기본 목록에 다시 표시할까요?"),
                               If(archived, "자료 보관", "보관 해제"), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
            ' Id and RowVersion are read on the UI thread before the worker starts, so the
            ' background call never touches the grid row.
            Dim documentId = Convert.ToInt64(row("Id"))
            Dim rowVersion = Convert.ToInt64(row("RowVersion"))
            ' Blocking actions here stops a second archive, edit or history request from starting
            ' while the dialog runs.
            _loading = True
            UpdateSelectionActions()
            Dim completed = False
            Try
                Using progress As New ProgressDialog(If(archived, "자료 보관 중", "보관 해제 중"),
                                                 "처리 결과를 저장하고 있습니다. 완료될 때까지 잠시 기다려 주세요.",
                                                 Function() Task.Run(Sub() _archiver(documentId, rowVersion, archived)))
                    progress.ShowDialog(FindForm())
                    ' Rethrowing the worker's captured failure routes it to the same error display
                    ' as synchronous errors.
                    If progress.Failure IsNot Nothing Then Throw progress.Failure
                End Using
                completed = True
            Catch ex As Exception
                If Not IsDisposed Then UI.UiErrors.Show(Me, ex)
            Finally
                ' The page may have been disposed while the modal dialog was open, so its state is
                ' only reset if it still exists.
                If Not IsDisposed Then
                    _loading = False
                    UpdateSelectionActions()
                End If
            End Try
            ' The refresh happens only after success and outside the Try, because RefreshData
            ' reports its own errors in the footer.
            If completed AndAlso Not IsDisposed Then RefreshData(If(archived, "보관했습니다. '보관 자료도 보기'로 다시 찾을 수 있습니다.", "보관을 해제했습니다."))
        End Sub

        ''' <summary>
        ''' Loads the selected record's change log behind a progress dialog and shows it in a modal
        ''' grid.
        ''' </summary>
        Private Sub ShowHistory(sender As Object, e As EventArgs)
            If CurrentId() = 0 OrElse _history Is Nothing OrElse _loading Then Return
            Try
                Dim id = CurrentId()
                Dim log As DataTable = Nothing
                ' log is assigned on the worker thread and read only after the progress dialog has
                ' closed.
                Using progress As New ProgressDialog("변경 이력 확인", "최근 기록을 가져옵니다.", Function() Task.Run(Sub() log = _history(id)))
                    progress.ShowDialog(FindForm())
                    If progress.Failure IsNot Nothing Then Throw progress.Failure
                End Using
                ' The table is disposed when the history dialog closes, after the grid that
                ' displayed it has gone.
                Using log
                    Using dialog As New Form()
                        UI.UiTheme.Apply(dialog)
                        ' The caption's limit of 500 comes from the history delegate; nothing here
                        ' trims the table.
                        dialog.Text = "변경 이력 · 최근 500건"
                        dialog.ClientSize = New Size(950, 520)
                        dialog.MinimumSize = New Size(600, 360)
                        dialog.StartPosition = FormStartPosition.CenterParent
                        dialog.Padding = New Padding(16)
                        Dim grid = UI.UiTheme.Grid()
                        grid.DataSource = log
                        dialog.Controls.Add(grid)
                        dialog.ShowDialog(FindForm())
                    End Using
                End Using
            Catch ex As Exception
                UI.UiErrors.Show(Me, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Ctrl+F focuses and selects the search text, F5 reloads and Ctrl+N starts a new record;
        ''' returning True stops further handling of the key.
        ''' </summary>
        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
            If keyData = (Keys.Control Or Keys.F) Then
                _search.Focus()
                _search.SelectAll()
                Return True
            ElseIf keyData = Keys.F5 Then
                RefreshData()
                Return True
            ElseIf keyData = (Keys.Control Or Keys.N) Then
                CreateNewRecord()
                Return True
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function

        ''' <summary>
        ''' Bumping the version makes any in-flight load dispose its result, and the bound table is
        ''' detached before it is disposed.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                _loadVersion += 1
                If _grid IsNot Nothing Then
                    Dim table = TryCast(_grid.DataSource, DataTable)
                    _grid.DataSource = Nothing
                    table?.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub
        ''' <summary>
        ''' Async Sub, so callers never wait for it. Code after the Await resumes on the UI thread,
        ''' and each caller's overlap is resolved through _loadVersion.
        ''' </summary>
        Public Async Sub RefreshData(Optional successMessage As String = "")
            If IsDisposed OrElse Disposing Then Return
            _loadVersion += 1
            Dim loadId = _loadVersion
            ' The filters are captured now; edits made during the load do not affect this request
            ' but take effect on the next refresh.
            Dim appliedQuery = _search.Text.Trim()
            Dim includeArchived = _includeArchived.Checked
            ' The selection and scroll position are saved so they can be restored after rebinding
            ' replaces all the rows.
            Dim selectedId = CurrentId()
            Dim firstVisibleRow = _grid.FirstDisplayedScrollingRowIndex
            Dim existingIds As New HashSet(Of Long)
            Dim existingTable = TryCast(_grid.DataSource, DataTable)
            ' The old ids are collected only when a new record must be found, because the set is
            ' used for nothing else.
            If _pendingNewSelection AndAlso existingTable IsNot Nothing AndAlso existingTable.Columns.Contains("Id") Then
                For Each existingRow As DataRow In existingTable.Rows
                    existingIds.Add(Convert.ToInt64(existingRow("Id")))
                Next
            End If
            Dim selectNewRecord = _pendingNewSelection
            ' The flag is consumed immediately, even if this load later turns out to be stale.
            _pendingNewSelection = False
            _loading = True
            _feedback.Text = "목록을 불러오는 중…"
            _feedback.ForeColor = UI.UiTheme.Muted
            _emptyAction.Enabled = False
            UpdateSelectionActions()
            Try
                ' The reader runs on the thread pool with the captured values only.
                Dim loaded = Await Task.Run(Function() _reader(appliedQuery, includeArchived))
                ' A stale or post-dispose result is disposed here and never bound.
                If IsDisposed OrElse Disposing OrElse loadId <> _loadVersion Then
                    loaded.Dispose()
                    Return
                End If
                Dim previousTable = TryCast(_grid.DataSource, DataTable)
                _grid.DataSource = loaded
                ' The previous table is disposed only after the grid has switched to the new one,
                ' so the grid never shows a disposed table.
                previousTable?.Dispose()
                _queryApplied = appliedQuery
                Dim target As DataGridViewRow = Nothing
                ' In new-record mode, the first row whose id was absent before wins and ends the
                ' loop. Otherwise, the row matching the previous id is kept. Example: old ids
                ' {1,2,3} and loaded ids {1,2,3,4} select the row with id 4.
                For Each candidate As DataGridViewRow In _grid.Rows
                    Dim rowView = TryCast(candidate.DataBoundItem, DataRowView)
                    If rowView IsNot Nothing AndAlso loaded.Columns.Contains("Id") Then
                        Dim rowId = Convert.ToInt64(rowView("Id"))
                        If selectNewRecord AndAlso Not existingIds.Contains(rowId) Then
                            target = candidate
                            Exit For
                        End If
                        If rowId = selectedId Then target = candidate
                    End If
                Next
                ' When no match is found (no prior selection, or the row was filtered out), the
                ' first row becomes current.
                If target Is Nothing AndAlso _grid.Rows.Count > 0 Then target = _grid.Rows(0)
                If target IsNot Nothing Then
                    ' CurrentCell must be a visible cell, so the first visible one is used in case
                    ' columns are hidden.
                    Dim firstVisibleCell = target.Cells.Cast(Of DataGridViewCell)().FirstOrDefault(Function(c) c.Visible)
                    If firstVisibleCell IsNot Nothing Then _grid.CurrentCell = firstVisibleCell
                End If
                ' The old scroll offset is restored only if it is still in range, and not after a
                ' new-record save, so the new row stays in view.
                If Not selectNewRecord AndAlso firstVisibleRow >= 0 AndAlso firstVisibleRow < _grid.Rows.Count Then
                    _grid.FirstDisplayedScrollingRowIndex = firstVisibleRow
                End If
                ' An empty result brings the overlay to the front with texts that depend on
                ' whether a search was applied and whether adding is possible.
                _empty.Visible = loaded.Rows.Count = 0
                If _empty.Visible Then
                    _empty.BringToFront()
                    _emptyTitle.Text = If(appliedQuery <> "", "검색 결과가 없습니다", "아직 등록된 자료가 없습니다")
                    _emptyDetail.Text = If(appliedQuery <> "",
                        "이름이나 번호의 일부로 다시 검색하거나 검색 조건을 지워보세요.",
                        If(_editor IsNot Nothing,
                           "아래 버튼으로 첫 자료를 등록해 보세요. 필요한 정보만 먼저 입력해도 됩니다.",
                           "아직 표시할 기록이 없습니다. 관련 업무를 처리하면 이곳에 나타납니다."))
                    ' With no search and no editor there is nothing useful to offer, so the button
                    ' is hidden.
                    _emptyAction.Visible = appliedQuery <> "" OrElse _editor IsNot Nothing
                    _emptyAction.Text = If(appliedQuery <> "", "검색 조건 지우기", _addCaption)
                    _emptyAction.Enabled = True
                End If
                ' The count uses N0 grouping, so 1234 rows show as 1,234; at 500 or more rows a
                ' hint to narrow the search is appended.
                _count.Text = loaded.Rows.Count.ToString("N0") & "건 표시" &
                              If(appliedQuery <> "", " · 검색: " & appliedQuery, "") &
                              If(loaded.Rows.Count >= 500, " · 더 많은 자료가 있을 수 있습니다. 검색 범위를 좁혀주세요.", "")
                _feedback.ForeColor = UI.UiTheme.Accent
                _feedback.Text = If(successMessage <> "", successMessage, "Ctrl+F 검색  ·  Ctrl+N 새 등록  ·  Enter 선택 항목 열기")
            Catch ex As Exception
                ' Errors from a superseded or disposed load are dropped so they cannot overwrite a
                ' newer result.
                If IsDisposed OrElse Disposing OrElse loadId <> _loadVersion Then Return
                _feedback.ForeColor = UI.UiTheme.Danger
                _feedback.Text = UI.UiErrors.Message(ex)
                ' If a previous table is still bound it stays visible; the failure overlay
                ' replaces the list only when nothing has loaded yet.
                If _grid.DataSource Is Nothing Then
                    _empty.Visible = True
                    _emptyTitle.Text = "목록을 불러오지 못했습니다"
                    _emptyDetail.Text = "아래 오류 안내를 확인한 뒤 새로고침하세요. 자료가 삭제된 것은 아닙니다."
                    _emptyAction.Visible = False
                End If
            Finally
                ' Only the newest load clears _loading, so a stale load finishing late cannot
                ' re-enable the actions while a newer one is running.
                If Not IsDisposed AndAlso loadId = _loadVersion Then
                    _loading = False
                    UpdateSelectionActions()
                End If
            End Try
        End Sub
    End Class
End Namespace
