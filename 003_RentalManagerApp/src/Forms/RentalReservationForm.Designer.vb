Imports System.Globalization
Imports RentalManager.App.UI
Imports RentalManager.Core
Imports RentalManager.Core.Models

Namespace Forms
    Partial Public NotInheritable Class RentalReservationForm

        ''' <summary>
        ''' id 0 starts a new reservation; any other id edits that order.
        ''' </summary>
        Public Sub New(services As AppServices, id As Long)
            MyBase.New(If(id = 0, "새 예약", "예약 수정"), "고객과 기간, 렌탈 품목을 입력합니다. 계약 확정 전까지 수정할 수 있습니다.", "예약 저장")
            _services = services
            _value = If(id = 0, New RentalOrder(), services.Rentals.GetOrder(id))
            ClientSize = New Size(820, 860)

            Dim customer = AddLookup("고객 *", services.Catalog.Lookups(CatalogList.Customers, ""), _value.CustomerId)
            Dim startDate = AddDate("시작일 *", _value.StartDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
            Dim endDate = AddDate("반납 예정일 *", _value.EndDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
            ' Both days are part of the order, so the pickers have no check box to leave them out.
            For Each picker In {startDate, endDate}
                picker.ShowCheckBox = False
                SetHint(picker, "")
            Next
            SetHint(endDate, "시작일과 반납 예정일을 모두 포함합니다.")
            Dim billing = AddChoice("청구 방식 *", {New OptionItem("ONCE", "기간 총액 · 출고 시 청구"), New OptionItem("MONTH", "월 후불 · 일할 청구")}, _value.BillingMode)

            _lines = UiTheme.Grid()
            _lines.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            Dim actions = UiTheme.Actions()
            Dim addButton = UiTheme.Button("품목 추가", False)
            Dim editButton = UiTheme.Button("선택 품목 수정", False)
            Dim removeButton = UiTheme.Button("선택 품목 삭제", False)
            UiTheme.SetGlyph(addButton, UiGlyph.Plus)
            AddHandler addButton.Click, AddressOf AddLine_Click
            AddHandler editButton.Click, AddressOf EditLine_Click
            AddHandler removeButton.Click, AddressOf RemoveLine_Click
            AddHandler _lines.CellDoubleClick, Sub(sender, e) If e.RowIndex >= 0 Then EditLine_Click(sender, e)
            actions.Controls.AddRange(New Control() {addButton, editButton, removeButton})
            ' The panel is the required field: RefreshLines writes the lines into its Text.
            _itemsPanel = New TableLayoutPanel With {.ColumnCount = 1, .RowCount = 2, .Height = 280, .BackColor = Color.White}
            _itemsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            _itemsPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            _itemsPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            _itemsPanel.Controls.Add(actions, 0, 0)
            _itemsPanel.Controls.Add(_lines, 0, 1)
            AddField("렌탈 품목 *", _itemsPanel)
            Dim memo = AddText("계약 메모", _value.Memo, 4000, True)
            RefreshLines()

            SaveAsyncAction = Async Function()
                                  ' Copied on the UI thread; the service runs on a worker thread.
                                  _value.CustomerId = LookupId(customer)
                                  _value.StartDate = startDate.Value.Date
                                  _value.EndDate = endDate.Value.Date
                                  _value.BillingMode = ChoiceKey(billing)
                                  _value.Memo = memo.Text
                                  If _value.Id = 0 Then
                                      Await Task.Run(Function() services.Rentals.CreateReservation(_value))
                                  Else
                                      Await Task.Run(Sub() services.Rentals.UpdateReservation(_value))
                                  End If
                              End Function
        End Sub
    End Class
End Namespace
