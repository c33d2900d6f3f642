' Opens the modal dialogs used to work on rental orders and invoices: returning and cancelling
' orders, recording and voiding payments, viewing details, and exporting a printable contract.
' Most editors build an EditFormBase with labelled fields and set a SaveAction closure that calls
' the matching _services.Rentals method. Because the closure captures the field controls, it reads
' their values only when it runs. DescribeLines is shared by the return and details dialogs, and
' ContractHtml builds the page that ExportContract writes to disk.
Imports System.Net
Imports System.Text
Imports RentalManager.Common
Imports RentalManager.Core.Models

Namespace Forms
    Public NotInheritable Class RentalEditors
        ''' <summary>
        ''' Set once by the constructor; supplies the rental service, the session and the settings
        ''' to every editor in this class.
        ''' </summary>
        Private ReadOnly _services As AppServices

        Public Sub New(services As AppServices)
            _services = services
        End Sub

        Public Sub EditReservation(owner As IWin32Window, id As Long)
            Using form As New RentalReservationForm(_services, id)
                form.ShowDialog(owner)
            End Using
        End Sub

        Public Sub ReturnOrder(owner As IWin32Window, value As RentalOrder)
            ' The return date in the subtitle is for display only; the service call below receives
            ' no date.
            Using form As New EditFormBase("전량 반납", value.ContractCode & " · " & value.CustomerName & " / 반납일: " & Date.Today.ToString("yyyy-MM-dd"), "반납 처리")
                form.AddText("반납 품목", DescribeLines(value), 12000, True, False, True)
                ' Starts at zero and is converted with CLng when the closure runs.
                Dim damage = form.AddMoney("연체·파손 등 추가 청구액 (원)", 0L)
                form.SetHint(damage, "합의한 추가 요금만 입력하세요. 자동 연체료나 보증금 정산은 하지 않습니다.")
                Dim memo = form.AddText("반납 점검 결과 / 추가 요금 사유 *", "정상 반납", 1000, True, False, False)
                ' Along with the id, this passes the order's RowVersion as it was when the dialog
                ' opened.
                form.SaveAction = Sub() _services.Rentals.ReturnOrder(value.Id, value.RowVersion, CLng(damage.Value), memo.Text)
                form.ShowDialog(owner)
            End Using
        End Sub

        Public Sub Cancel(owner As IWin32Window, value As RentalOrder)
            Using form As New EditFormBase("예약 / 계약 취소", value.OrderCode & " · " & value.CustomerName, "취소 처리")
                Dim reason = form.AddText("취소 사유 *", "", 400, True, False, False)
                form.SaveAction = Sub() _services.Rentals.Cancel(value.Id, value.RowVersion, reason.Text)
                form.ShowDialog(owner)
            End Using
        End Sub

        Public Sub Payment(owner As IWin32Window, row As DataRow)
            Using form As New EditFormBase("결제 · 수납 등록", CStr(row("청구번호")) & " · " & CStr(row("고객명")), "수납 등록")
                Dim due = CLng(row("미수금"))
                ' A zero or negative balance stops the dialog before it is shown, and the Using
                ' block still disposes the form.
                If due <= 0 Then Throw New UserFriendlyException("이미 완납된 청구서입니다.")
                form.AddText("현재 미수금", due.ToString("N0") & "원", 200, False, False, True)
                ' Defaults to the full outstanding balance, so a due of 150,000 opens with 150,000
                ' already entered.
                Dim amount = form.AddNumber("이번 수납액 (원) *", CDec(due), 1D, CDec(due))
                Dim method = form.AddChoice("결제 수단 *", New UI.OptionItem() {New UI.OptionItem("TRANSFER", "계좌이체"), New UI.OptionItem("CASH", "현금"), New UI.OptionItem("CARD", "카드"), New UI.OptionItem("OTHER", "기타")}, "TRANSFER")
                Dim memo = form.AddText("결제 메모", "", 400, False, False, False)
                form.SetHint(memo, "실제 입금/카드 결제를 확인한 뒤 기록하세요. 이 버튼은 외부 결제를 실행하지 않습니다.")
                form.SaveAction = Sub() _services.Rentals.RecordPayment(CLng(row("Id")), CLng(amount.Value), EditFormBase.ChoiceKey(method), memo.Text)
                form.ShowDialog(owner)
            End Using
        End Sub

        Public Sub PaymentHistory(owner As IWin32Window, invoiceId As Long)
            Using historyForm As New Form With {.Text = "수납 내역", .Size = New Size(1050, 580), .StartPosition = FormStartPosition.CenterParent}
                UI.UiTheme.Apply(historyForm)
                Dim grid = UI.UiTheme.Grid()
                grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
                ' The new table is bound before the old one is disposed, so the grid never points
                ' at a disposed table.
                Dim refresh As Action = Sub()
                                            Dim old = TryCast(grid.DataSource, DataTable)
                                            grid.DataSource = _services.Rentals.ReadPayments(invoiceId)
                                            old?.Dispose()
                                        End Sub
                Dim actions = UI.UiTheme.Actions()
                actions.Dock = DockStyle.Bottom
                Dim reverse = UI.UiTheme.Button("선택 수납 취소", False)
                ' Only administrators can use the button; the label added below explains this to
                ' everyone else.
                reverse.Enabled = _services.Session.IsAdministrator
                AddHandler reverse.Click, Sub()
                                              Try
                                                  ' With no selected row, the click does nothing.
                                                  If grid.CurrentRow Is Nothing Then Return
                                                  Dim paymentRow = CType(grid.CurrentRow.DataBoundItem, DataRowView).Row
                                                  ' A payment whose status column reads "취소" has
                                                  ' already been voided and is rejected.
                                                  If CStr(paymentRow("상태")) = "취소" Then Throw New UserFriendlyException("이미 취소된 수납입니다.")
                                                  Using reasonForm As New EditFormBase("수납 취소", "원래 수납 기록은 보존하고 미수금을 다시 반영합니다.", "수납 취소")
                                                      Dim reason = reasonForm.AddText("취소 사유 *", "", 400, True, False, False)
                                                      reasonForm.SaveAction = Sub() _services.Rentals.VoidPayment(CLng(paymentRow("Id")), reason.Text)
                                                      ' The grid is reloaded only after a successful void,
                                                      ' so that the changed status and balance show.
                                                      If reasonForm.ShowDialog(historyForm) = DialogResult.OK Then refresh()
                                                  End Using
                                              Catch ex As Exception
                                                  ' Errors are shown over the history window instead
                                                  ' of escaping the click handler.
                                                  UI.UiErrors.Show(historyForm, ex)
                                              End Try
                                          End Sub
                actions.Controls.Add(reverse)
                actions.Controls.Add(UI.UiTheme.Label("수납 취소는 관리자만 처리할 수 있습니다.", 9.0F, False))
                historyForm.Controls.Add(grid)
                historyForm.Controls.Add(actions)
                ' Loads the payments once before the window first appears.
                refresh()
                historyForm.ShowDialog(owner)
            End Using
        End Sub

        Public Sub Details(owner As IWin32Window, value As RentalOrder)
            Using form As New EditFormBase("예약 / 계약 상세", value.OrderCode & " · " & value.CustomerName, "닫기")
                ' This is a read-only view. A no-op SaveAction with no discard prompt makes the
                ' button simply close it.
                form.ConfirmDiscardChanges = False
                form.SaveAction = Sub()
                                  End Sub
                form.AddText("계약번호", value.ContractCode, 200, False, False, True)
                form.AddText("계약 기간", value.StartDate.ToString("yyyy-MM-dd") & " ~ " & value.EndDate.ToString("yyyy-MM-dd"), 200, False, False, True)
                ' Only "MONTH" selects monthly billing; any other value is described as a
                ' whole-period fee.
                form.AddText("청구 기준", If(value.BillingMode = "MONTH", "월 단가 · 후불 일할 청구", "전체 기간 대여료"), 200, False, False, True)
                form.AddText("품목", DescribeLines(value), 12000, True, False, True)
                form.AddText("계약 메모", value.Memo, 4000, True, False, True)
                Dim events = _services.Rentals.ReadEvents(value.Id)
                ' Each event becomes one line. Convert.ToString is used for the timestamp because
                ' it turns DBNull into an empty string, while CStr would throw.
                form.AddText("작업 이력", String.Join(Environment.NewLine, events.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToString(r("처리일시")) & " / " & CStr(r("처리내용")) & " / " & CStr(r("담당자")))), 32000, True, False, True)
                form.ShowDialog(owner)
            End Using
        End Sub

        ''' <summary>
        ''' Formats one line per order item. Product "Tent", asset "A-1", quantity 2 and price 30000
        ''' give "Tent [A-1] · 2개 × 30,000원 = 60,000원". With an empty asset code the bracket part is
        ''' left out.
        ''' </summary>
        Public Shared Function DescribeLines(value As RentalOrder) As String
            Return String.Join(Environment.NewLine, value.Lines.Select(Function(l) l.ProductName & If(l.AssetCode = "", "", " [" & l.AssetCode & "]") & " · " & l.Quantity.ToString("N0") & "개 × " & l.UnitPrice.ToString("N0") & "원 = " & (l.Quantity * l.UnitPrice).ToString("N0") & "원"))
        End Function

        Public Sub ExportContract(owner As IWin32Window, value As RentalOrder)
            ' Export requires a contract code, so an order that has no contract yet is refused.
            If value.ContractCode = "" Then Throw New UserFriendlyException("계약을 먼저 확정하세요.")
            Using save As New SaveFileDialog() With {.Filter = "인쇄용 HTML|*.html", .FileName = value.ContractCode & ".html", .OverwritePrompt = True}
                If save.ShowDialog(owner) <> DialogResult.OK Then Return
                ' Writes UTF-8 without a byte order mark, which matches the charset declared in
                ' the page's meta tag.
                IO.File.WriteAllText(save.FileName, ContractHtml(value, _services.Settings.Company().CompanyName), New UTF8Encoding(False))
                MessageBox.Show(owner, "계약서를 저장했습니다. 저장한 HTML을 브라우저에서 열고 인쇄(Ctrl+P)할 수 있습니다.", "계약서 저장", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Using
        End Sub

        ''' <summary>
        ''' Builds a self-contained HTML contract with inline print styles. User-supplied text is
        ''' passed through HtmlEncode, while dates, numbers and fixed labels are appended directly.
        ''' </summary>
        Public Shared Function ContractHtml(value As RentalOrder, company As String) As String
            Dim statuses = New Dictionary(Of String, String) From {{"RESERVED", "예약"}, {"CONTRACTED", "계약 확정"}, {"DISPATCHED", "대여 중"}, {"RETURNED", "반납 완료"}, {"CANCELLED", "취소"}}
            ' A status code not found in the table is shown as "상태 확인 필요" instead of throwing.
            Dim status = If(statuses.ContainsKey(value.Status), statuses(value.Status), "상태 확인 필요")
            Dim b As New StringBuilder("<!doctype html><html lang='ko'><meta charset='utf-8'><title>렌탈 계약서</title><style>body{font:15px/1.7 sans-serif;max-width:900px;margin:40px auto;color:#17263d}h1{border-bottom:3px solid #2256a6}table{width:100%;border-collapse:collapse}th,td{border:1px solid #bbb;padding:12px;text-align:left}pre{white-space:pre-wrap;font:inherit}.sign{margin-top:60px;display:flex;justify-content:space-between}@media print{body{margin:20px}}</style><h1>렌탈 계약서</h1>")
            b.Append("<p>계약번호: ").Append(WebUtility.HtmlEncode(value.ContractCode)).Append(" / 상태: ").Append(status).Append("</p><p>공급자: ").Append(WebUtility.HtmlEncode(company)).Append("<br>고객: ").Append(WebUtility.HtmlEncode(value.CustomerName)).Append("</p>")
            b.Append("<p>기간: ").Append(value.StartDate.ToString("yyyy-MM-dd")).Append(" ~ ").Append(value.EndDate.ToString("yyyy-MM-dd")).Append(" (양 끝 날짜 포함)<br>청구 방식: ").Append(If(value.BillingMode = "MONTH", "월 후불 · 실제 사용일 / 해당 월 일수로 일할 계산", "전체 기간 대여료 · 출고 시 청구")).Append("</p>")
            b.Append("<table><tr><th>품목 / 자산</th><th>수량</th><th>단가</th><th>금액</th></tr>")
            For Each l In value.Lines
                ' The product name and asset code are joined by a space before encoding, so an
                ' item without an asset code gets a trailing space.
                b.Append("<tr><td>").Append(WebUtility.HtmlEncode(l.ProductName & " " & l.AssetCode)).Append("</td><td>").Append(l.Quantity.ToString("N0")).Append("</td><td>").Append(l.UnitPrice.ToString("N0")).Append("원</td><td>").Append((l.UnitPrice * l.Quantity).ToString("N0")).Append("원</td></tr>")
            Next
            ' The total is the sum of price × quantity over all lines, labelled as a monthly
            ' amount in MONTH mode. The memo goes inside a pre block so that its line breaks
            ' survive.
            b.Append("</table><p>합계 ").Append(If(value.BillingMode = "MONTH", "월 ", "")).Append(value.Lines.Sum(Function(l) l.UnitPrice * l.Quantity).ToString("N0")).Append("원</p><h2>합의 사항</h2><pre>").Append(WebUtility.HtmlEncode(value.Memo)).Append("</pre><p>추가 연체·파손 요금은 반납 시 별도로 합의하여 기록합니다.</p><div class='sign'><span>공급자 서명: __________________</span><span>고객 서명: __________________</span></div></html>")
            Return b.ToString()
        End Function
    End Class
End Namespace
