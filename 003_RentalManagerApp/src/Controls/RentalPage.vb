' Shows one stage of the rental workflow; the stage key passed to the constructor picks the title,
' the status filter list and which action buttons exist. Rows come from the rental service as a
' DataTable that the grid shows through its DefaultView. The status combo narrows that view with a
' RowFilter, and the footer totals are recomputed from the narrowed view. Every button runs
' through AddButton, which checks the session user, runs the action and then reloads.
' SelectionChanged enables buttons from the current row's StatusCode and rewrites the preview
' line, so it runs after every reload, filter change and selection change.
Imports RentalManager.App.Forms
Imports RentalManager.App.UI
Imports RentalManager.Common
Imports RentalManager.Core.Models

Namespace Controls

    ''' <summary>
    ''' ① 예약/계약 ② 출고 ③ 반납 ④ 결제/월 청구 워크플로를 하나의 일관된 화면 구조로 제공합니다.
    ''' 각 단계는 자신의 작업과 관련 데이터만 전면에 두어 다음 행동을 분명히 합니다.
    ''' </summary>
    Public NotInheritable Class RentalPage
        Inherits UserControl

        Private ReadOnly _services As AppServices
        Private ReadOnly _editors As RentalEditors
        ''' <summary>
        ''' One of the six stage keys handled in the constructor; any other key throws there before
        ''' any control is built.
        ''' </summary>
        Private ReadOnly _stage As String
        Private ReadOnly _grid As DataGridView
        Private ReadOnly _search As TextBox
        Private ReadOnly _summary As Label
        Private ReadOnly _preview As Label
        Private ReadOnly _filter As ComboBox
        ''' <summary>
        ''' Buttons keyed by action name, filled only by AddButton. Dictionary.Add throws on a
        ''' repeated key, so each key may be added once per page. SelectionChanged, the double-click
        ''' handler and the shortcut keys find buttons here.
        ''' </summary>
        Private ReadOnly _actions As New Dictionary(Of String, Button)
        Private ReadOnly _month As DateTimePicker
        ''' <summary>
        ''' Owned by this control: each reload replaces it and disposes the previous table, and
        ''' Dispose releases the last one.
        ''' </summary>
        Private _table As DataTable
        ''' <summary>
        ''' Set while RefreshData runs so that a nested call made during the reload returns at once
        ''' instead of reloading again.
        ''' </summary>
        Private _loading As Boolean

        ''' <summary>
        ''' Both stages list invoices rather than orders and share the same buttons and filter
        ''' states. The billing stage only adds the month picker and the generate button.
        ''' </summary>
        Private ReadOnly Property IsBilling As Boolean
            Get
                Return _stage = "payments" OrElse _stage = "billing"
            End Get
        End Property

        Public Sub New(services As AppServices, stage As String)
            _services = services
            _stage = stage
            _editors = New RentalEditors(services)
            Dock = DockStyle.Fill
            AutoScaleDimensions = New SizeF(96.0!, 96.0!)
            AutoScaleMode = AutoScaleMode.Dpi
            BackColor = UiTheme.Canvas
            Padding = New Padding(24, 20, 24, 16)

            Dim title As String, subtitle As String
            ' Only these six keys are accepted; anything else raises ArgumentOutOfRangeException.
            Select Case stage
                Case "reservations"
                    title = "예약 관리"
                    subtitle = "고객 · 품목 · 기간을 예약하고 재고를 확보하세요. 예약 상태에서 수정하고 계약으로 확정합니다."
                Case "contracts"
                    title = "계약 관리"
                    subtitle = "확정된 계약과 진행 상태를 확인하세요. 계약서를 저장하고 출고 전 내용을 점검합니다."
                Case "dispatch"
                    title = "출고 관리"
                    subtitle = "계약 기간 안의 품목을 전량 출고합니다. 재고와 출고 이력이 함께 반영됩니다."
                Case "returns"
                    title = "반납 관리"
                    subtitle = "대여 중인 계약을 전량 반납 처리합니다. 연체 · 파손 추가 요금은 합의한 금액을 입력하세요."
                Case "payments"
                    title = "결제 · 미수금"
                    subtitle = "실제 수납을 청구서에 기록하세요. 분할 수납과 취소 내역, 남은 미수금을 함께 관리합니다."
                Case "billing"
                    title = "월 청구"
                    subtitle = "월 후불: 지난 월 또는 반납 완료 계약을 일할 청구합니다. 같은 계약 · 월의 청구는 한 번만 생성됩니다."
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(stage))
            End Select

            ' Seven rows: title, subtitle, flow strip, search bar, action bar, grid and footer.
            ' Only the grid row is sized by percent, so it takes all the height the auto-sized
            ' rows leave.
            Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 7, .Margin = New Padding(0)}
            root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
            For i = 0 To 4 : root.RowStyles.Add(New RowStyle(SizeType.AutoSize)) : Next
            root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
            root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            root.Controls.Add(UiTheme.Label(title, 22.0!, True), 0, 0)
            Dim subtitleLabel = UiTheme.WrappedLabel(subtitle, 10.0!)
            subtitleLabel.ForeColor = UiTheme.Muted : subtitleLabel.Dock = DockStyle.Fill : subtitleLabel.Margin = New Padding(0, 6, 0, 12)
            root.Controls.Add(subtitleLabel, 0, 1)
            Dim flow As Label = UiTheme.WrappedLabel("01 예약   →   02 계약   →   03 출고   →   04 반납     ·     결제 / 월 청구", 10.0!, True)
            flow.ForeColor = UiTheme.Navy
            flow.Dock = DockStyle.Fill
            flow.Padding = New Padding(12)
            flow.BackColor = Color.FromArgb(233, 241, 255)
            root.Controls.Add(flow, 0, 2)

            Dim searchFlow As FlowLayoutPanel = UiTheme.Actions()
            searchFlow.WrapContents = True
            searchFlow.Margin = New Padding(0, 12, 0, 6)
            _search = New CueTextBox With {.Width = 230, .MaxLength = 100, .Cue = "번호 · 고객명 검색", .AccessibleName = "예약/계약/고객 검색", .Margin = New Padding(0, 8, 12, 4)}
            searchFlow.Controls.Add(_search)
            _filter = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 145, .Margin = New Padding(0, 8, 12, 4)}
            _filter.Items.Add("전체 상태")
            ' Each entry must match a value of the 상태 column exactly, because ApplyFilter builds
            ' the RowFilter from the selected text. Index 0 means no filter.
            Dim states As String() = If(IsBilling,
                New String() {"미수", "부분수납", "연체", "완납"},
                New String() {"예약", "계약확정", "대여중", "반납완료", "취소"})
            For Each state In states : _filter.Items.Add(state) : Next
            _filter.SelectedIndex = 0
            searchFlow.Controls.Add(_filter)
            AddButton(searchFlow, "search", "검색 · 새로고침", Sub()
                                                                   RefreshData()
                                                               End Sub)
            ' Created for every stage because the field is ReadOnly, but added to the layout only
            ' on the billing stage. It defaults to the previous month.
            _month = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM", .ShowUpDown = True, .Width = 130, .Margin = New Padding(12, 8, 8, 4), .Value = Date.Today.AddMonths(-1)}
            If stage = "billing" Then
                searchFlow.Controls.Add(_month)
                ' The key "generate" is skipped by AddButton's automatic reload, so this handler
                ' reloads itself before showing the count of invoices created for the chosen
                ' month.
                AddButton(searchFlow, "generate", "월 청구 생성", Sub()
                                                                      Dim createdCount = _services.Rentals.GenerateMonthlyInvoices(_month.Value)
                                                                      RefreshData()
                                                                      MessageBox.Show(Me, _month.Value.ToString("yyyy-MM") & " 청구 " & createdCount.ToString() & "건을 생성했습니다." & Environment.NewLine &
                                                                              "이미 청구했거나 아직 월이 끝나지 않은 대여 중 계약은 제외됩니다.",
                                                                              "월 청구", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                                                                  End Sub, True)
            End If
            root.Controls.Add(searchFlow, 0, 3)

            Dim workFlow As FlowLayoutPanel = UiTheme.Actions()
            workFlow.WrapContents = True
            workFlow.Margin = New Padding(0, 0, 0, 8)
            If IsBilling Then
                ' Passes the raw invoice row. SelectionChanged enables this button only while the
                ' row's 미수금 is above zero.
                AddButton(workFlow, "pay", "수납 등록", Sub()
                                                            _editors.Payment(Me, SelectedRow())
                                                        End Sub, True)
                AddButton(workFlow, "history", "수납 내역 · 취소", Sub()
                                                                       _editors.PaymentHistory(Me, CLng(SelectedRow()("Id")))
                                                                   End Sub)
                AddButton(workFlow, "details", "계약 상세", Sub()
                                                               ' Invoice rows carry OrderId, so the order is looked
                                                               ' up by that column rather than by Id.
                                                               _editors.Details(Me, _services.Rentals.GetOrder(CLng(SelectedRow()("OrderId"))))
                                                           End Sub)
            Else
                If stage = "reservations" Then
                    AddButton(workFlow, "new", "새 예약", Sub()
                                                               _editors.EditReservation(Me, 0)
                                                           End Sub, True)
                    AddButton(workFlow, "edit", "예약 수정", Sub()
                                                                 _editors.EditReservation(Me, CLng(SelectedRow()("Id")))
                                                             End Sub)
                    AddButton(workFlow, "confirm", "계약 확정", Sub()
                                                                    Dim row = SelectedRow()
                                                                    ' The RowVersion read into the grid goes to the
                                                                    ' service with the Id, so the service receives the
                                                                    ' version the user saw.
                                                                    If MessageBox.Show(Me, "선택한 예약을 계약으로 확정할까요? 확정 후 품목과 금액은 고정됩니다.", "계약 확정", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                                                        _services.Rentals.Confirm(CLng(row("Id")), CLng(row("RowVersion")))
                                                                    End If
                                                                End Sub)
                End If

                If stage = "contracts" OrElse stage = "dispatch" Then
                    AddButton(workFlow, "dispatch", "전량 출고", Sub()
                                                                     Dim row = SelectedRow()
                                                                     If MessageBox.Show(Me, "선택한 계약의 모든 품목을 오늘 출고할까요?", "출고 처리", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                                                         ' Uses the same Id and RowVersion pairing as the
                                                                         ' confirm action.
                                                                         _services.Rentals.Dispatch(CLng(row("Id")), CLng(row("RowVersion")))
                                                                     End If
                                                                 End Sub, True)
                End If
                If stage = "returns" Then
                    AddButton(workFlow, "return", "전량 반납", Sub()
                                                                   ' SelectedOrder re-reads the order and rejects it if
                                                                   ' it changed after the grid was loaded.
                                                                   _editors.ReturnOrder(Me, SelectedOrder())
                                                               End Sub, True)
                End If

                ' Shares the key "details" with the billing branch. Only one branch runs, so the
                ' key is added once.
                AddButton(workFlow, "details", "상세 · 이력", Sub()
                                                                  _editors.Details(Me, SelectedOrder())
                                                              End Sub)
                If stage <> "reservations" Then
                    AddButton(workFlow, "document", "계약서 저장", Sub()
                                                                       _editors.ExportContract(Me, SelectedOrder())
                                                                   End Sub)
                End If
                If stage = "reservations" OrElse stage = "contracts" Then
                    AddButton(workFlow, "cancel", "예약 / 계약 취소", Sub()
                                                                          _editors.Cancel(Me, SelectedOrder())
                                                                      End Sub)
                End If
            End If
            root.Controls.Add(workFlow, 0, 4)

            _grid = UiTheme.Grid()
            _grid.Name = "RentalGrid"
            _grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            root.Controls.Add(_grid, 0, 5)
            Dim footer As TableLayoutPanel = UiTheme.Stack(0)
            footer.Padding = New Padding(0, 10, 0, 0)
            _summary = UiTheme.WrappedLabel("", 10.0!, True) : _summary.Dock = DockStyle.Fill
            _preview = UiTheme.WrappedLabel("", 9.0!)
            _preview.ForeColor = UiTheme.Muted : _preview.Dock = DockStyle.Fill
            footer.Controls.Add(_summary) : footer.Controls.Add(_preview)
            root.Controls.Add(footer, 0, 6)
            Controls.Add(root)

            AddHandler _grid.SelectionChanged, Sub() SelectionChanged()
            AddHandler _grid.CellDoubleClick, Sub(sender, e)
                                                  ' RowIndex is -1 for a header click, so only data
                                                  ' rows trigger this. Going through PerformClick
                                                  ' applies the same user check, error handling and
                                                  ' reload as a real click.
                                                  If e.RowIndex >= 0 AndAlso _actions.ContainsKey("details") Then _actions("details").PerformClick()
                                              End Sub
            AddHandler _filter.SelectedIndexChanged, Sub() ApplyFilter()
            AddHandler _search.KeyDown, Sub(sender, e)
                                            If e.KeyCode = Keys.Enter Then
                                                ' Suppressing the key press keeps Enter from
                                                ' reaching the text box after the reload starts.
                                                e.SuppressKeyPress = True
                                                RefreshData()
                                            End If
                                        End Sub
            ' The first load waits for the Load event, so the control is fully built before data
            ' arrives.
            AddHandler Load, Sub() RefreshData()
        End Sub

        ''' <summary>
        ''' Wraps every action the same way: require a logged-in user, run the action, then reload.
        ''' Failures, including the UserFriendlyException thrown when nothing is selected, are shown
        ''' by UiErrors instead of propagating. The reload also runs when the user declines a
        ''' confirmation.
        ''' </summary>
        Private Sub AddButton(panel As FlowLayoutPanel, key As String, caption As String, action As Action, Optional primary As Boolean = False)
            Dim b = UiTheme.Button(caption, primary)
            _actions.Add(key, b) : panel.Controls.Add(b)
            AddHandler b.Click, Sub()
                                    Try
                                        _services.Session.RequireUser()
                                        action()
                                        ' "search" already reloads inside its action, and
                                        ' "generate" reloads before showing its message box, so
                                        ' both skip the second reload.
                                        If key <> "search" AndAlso key <> "generate" Then RefreshData()
                                    Catch ex As Exception
                                        UiErrors.Show(Me, ex)
                                    End Try
                                End Sub
        End Sub
        Private Function SelectedRow() As DataRow
            If _grid.CurrentRow Is Nothing Then Throw New UserFriendlyException("목록에서 처리할 항목을 선택하세요.")
            ' The cast assumes the grid is bound to a DataView, which RefreshData always sets.
            Return DirectCast(_grid.CurrentRow.DataBoundItem, DataRowView).Row
        End Function
        ''' <summary>
        ''' A row version check guards against stale data. For example, the grid loaded the order at
        ''' version 3, another session dispatched it and raised it to 4, so 3 ≠ 4 and the user is
        ''' asked to refresh.
        ''' </summary>
        Private Function SelectedOrder() As RentalOrder
            Dim row = SelectedRow()
            Dim order = _services.Rentals.GetOrder(CLng(row("Id")))
            If order.RowVersion <> CLng(row("RowVersion")) Then Throw New UserFriendlyException("자료가 변경되었습니다. 새로고침하고 다시 선택하세요.")
            Return order
        End Function

        Public Sub RefreshData()
            If _loading OrElse IsDisposed Then Exit Sub
            _loading = True
            Try
                ' Remembers the current row's Id so the selection can be restored after the
                ' reload; 0 when nothing is selected. SelectedRow cannot throw here because
                ' CurrentRow was checked first.
                Dim selected = If(_grid.CurrentRow Is Nothing, 0, CLng(SelectedRow()("Id")))
                ' The search text goes to the service. Billing stages read invoices whatever the
                ' stage key, and the others read orders for this stage.
                Dim fresh = If(IsBilling, _services.Rentals.ReadInvoices(_search.Text), _services.Rentals.ReadOrders(_stage, _search.Text))
                Dim old = _table
                _table = fresh
                _grid.DataSource = _table.DefaultView
                ' The grid is rebound to the new view before the old table is disposed, so it is
                ' never bound to a disposed table.
                If old IsNot Nothing Then old.Dispose()
                ' Key and status-code columns stay in the table for lookups and button rules but
                ' are hidden from the user.
                For Each hidden In New String() {"Id", "RowVersion", "StatusCode", "OrderId"}
                    If _grid.Columns.Contains(hidden) Then _grid.Columns(hidden).Visible = False
                Next
                ' The new view starts unfiltered, so the current combo choice is applied again.
                ApplyFilter()
                For Each row As DataGridViewRow In _grid.Rows
                    If CLng(row.Cells("Id").Value) = selected Then
                        ' Hidden columns cannot hold the current cell, so the first visible cell
                        ' of the matching row is used. If the row was filtered out or no longer
                        ' exists, the grid keeps its default selection.
                        _grid.CurrentCell = row.Cells.Cast(Of DataGridViewCell)().First(Function(cell) cell.Visible)
                        Exit For
                    End If
                Next
            Catch ex As Exception
                _summary.Text = "목록을 불러오지 못했습니다. 새로고침하세요." : UiErrors.Show(Me, ex)
            Finally
                ' Runs on both success and failure so the guard is cleared and the buttons match
                ' whatever the grid now shows.
                _loading = False : SelectionChanged()
            End Try
        End Sub
        Private Sub ApplyFilter()
            If _table Is Nothing Then Exit Sub
            ' For example, choosing 대여중 yields the filter 상태 = '대여중'. The values come from the
            ' fixed combo list, so none contains a quote.
            _table.DefaultView.RowFilter = If(_filter.SelectedIndex <= 0, "", "상태 = '" & CStr(_filter.SelectedItem) & "'")
            ' The count uses thousands separators, so 1234 rows show as 1,234건.
            _summary.Text = _table.DefaultView.Count.ToString("N0") & "건"
            If IsBilling Then
                Dim infoRows = _table.DefaultView.Cast(Of DataRowView)()
                ' The totals cover only the rows that pass the filter. Two visible invoices of
                ' 100,000 and 50,000 show 청구 150,000원.
                _summary.Text &= "   ·   청구 " & infoRows.Sum(Function(r) CDec(r("청구액"))).ToString("N0") & "원   ·   수납 " & infoRows.Sum(Function(r) CDec(r("수납액"))).ToString("N0") & "원   ·   미수 " & infoRows.Sum(Function(r) CDec(r("미수금"))).ToString("N0") & "원"
            End If
            SelectionChanged()
        End Sub
        Private Sub SelectionChanged()
            ' Returns early when called before both the grid and the preview label exist.
            If _grid Is Nothing OrElse _preview Is Nothing Then Exit Sub
            Dim current = TryCast(_grid.CurrentRow?.DataBoundItem, DataRowView)
            ' Invoice rows have no StatusCode, so the status stays empty on billing stages, where
            ' the status-based buttons are never created.
            Dim status = If(current Is Nothing OrElse IsBilling, "", CStr(current("StatusCode")))
            For Each pair In _actions
                ' By default a button is enabled only when a row is selected. For example, a
                ' CONTRACTED row enables dispatch, cancel and details, disables edit, confirm and
                ' return, and enables document only when 계약번호 is filled.
                Dim enabled = current IsNot Nothing
                Select Case pair.Key
                    Case "new", "search", "generate" : enabled = True
                    Case "edit", "confirm" : enabled = status = "RESERVED"
                    Case "dispatch" : enabled = status = "CONTRACTED"
                    Case "return" : enabled = status = "DISPATCHED"
                    Case "cancel" : enabled = status = "RESERVED" OrElse status = "CONTRACTED"
                    Case "document" : enabled = current IsNot Nothing AndAlso Convert.ToString(current("계약번호")) <> ""
                    ' The button counts as unpaid only while the balance converted to Long is
                    ' above zero.
                    Case "pay" : enabled = current IsNot Nothing AndAlso CLng(current("미수금")) > 0
                End Select
                pair.Value.Enabled = enabled
            Next
            If current Is Nothing Then
                ' With no current row the preview tells the user what to do next rather than
                ' staying blank.
                _preview.Text = If(IsBilling, "청구 내역이 없습니다. 출고 또는 월 청구 생성 후 수납을 등록할 수 있습니다.", "표시할 내역이 없습니다. 예약 관리에서 새 예약을 등록하세요.")
            ElseIf IsBilling Then
                _preview.Text = CStr(current("고객명")) & " · " & CStr(current("청구내용")) & " · 납기 " & CStr(current("납기일")) & " · " & CStr(current("상태"))
            Else
                _preview.Text = CStr(current("고객명")) & " · " & CStr(current("시작일")) & " ~ " & CStr(current("반납예정일")) & " · " & CStr(current("상태")) & "  |  상세 · 이력에서 품목과 처리 기록을 확인하세요."
            End If
        End Sub

        ''' <summary>
        ''' Returning True consumes the key. F5 reloads, Ctrl+F focuses the search box, and Ctrl+N
        ''' works only where a "new" button exists, which is the reservations stage.
        ''' </summary>
        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
            If keyData = Keys.F5 Then
                RefreshData()
                Return True
            ElseIf keyData = (Keys.Control Or Keys.F) Then
                _search.Focus()
                Return True
            ElseIf keyData = (Keys.Control Or Keys.N) AndAlso _actions.ContainsKey("new") Then
                _actions("new").PerformClick()
                Return True
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function
        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Releases the table this control owns before the base class disposes the child
            ' controls.
            If disposing AndAlso _table IsNot Nothing Then _table.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
