' Validates rental orders and drives their lifecycle through the rental repository. Reservations
' are created or updated, then moved by the named transitions CONFIRM, CANCEL, DISPATCH and
' RETURN, each carrying a fee and a note. Monthly invoicing and payments are routed here too, and
' voiding a payment is limited to administrators. MonthlyAmount is a shared helper that needs no
' session and prorates a line's price by the days of a calendar month it covers.
Imports RentalManager.Common
Imports RentalManager.Core.Contracts
Imports RentalManager.Core.Models

Namespace Services

Public NotInheritable Class RentalService
    Private ReadOnly _repository As IRentalRepository
    Private ReadOnly _session As SessionContext

    Public Sub New(repository As IRentalRepository, session As SessionContext)
        _repository = repository
        _session = session
    End Sub

    ''' <summary>
    ''' Shared by create and update: checks header fields, then each line, and as a side effect
    ''' rewrites Memo with its normalised value.
    ''' </summary>
    Private Sub ValidateOrder(value As RentalOrder)
        If value Is Nothing Then Throw New UserFriendlyException("예약 내용을 입력하세요.")
        If value.CustomerId <= 0 Then Throw New UserFriendlyException("고객을 선택하세요.")
        ' End must not precede start and must fall within ten years of it, comparing dates only,
        ' so a same-day order passes.
        If value.EndDate.Date < value.StartDate.Date OrElse value.EndDate.Date > value.StartDate.Date.AddYears(10) _
            Then Throw New UserFriendlyException("종료일은 시작일 이후, 10년 이내로 입력하세요.")
        Validation.Choice(value.BillingMode, "청구 방식", "ONCE", "MONTH")
        value.Memo = Validation.OptionalText(value.Memo, "계약 메모", 4000)
        If value.Lines Is Nothing OrElse value.Lines.Count = 0 OrElse value.Lines.Count > 100 Then
            Throw New UserFriendlyException("품목을 1~100개 추가하세요.")
        End If
        Dim total As Decimal = 0
        Dim seen As New HashSet(Of String)
        For Each line In value.Lines
            ' AssetId 0 marks a line without a specific asset; missing lines, negative asset ids
            ' and quantities outside 1 to 1,000,000 are refused.
            If line Is Nothing OrElse line.ProductId <= 0 OrElse line.AssetId < 0 OrElse line.Quantity < 1 OrElse line.Quantity > 1000000 _
                Then Throw New UserFriendlyException("상품과 수량을 확인하세요.")
            Validation.Money(line.UnitPrice, "단가")
            If line.AssetId > 0 AndAlso line.Quantity <> 1 Then Throw New UserFriendlyException("개별 자산 수량은 1개입니다.")
            ' Serial same asset is one row; lot rows are one per product because available quantity varies.
            If Not seen.Add(line.ProductId.ToString() & ":" & line.AssetId.ToString()) Then Throw New UserFriendlyException("같은 상품/자산은 한 줄로 합쳐 입력하세요.")
            ' The sum is kept in Decimal, so large price-times-quantity values do not overflow
            ' Long before the one-trillion cap is checked.
            total += CDec(line.UnitPrice) * line.Quantity
        Next
        If total > 1000000000000D Then Throw New UserFriendlyException("계약 금액은 1조 원 이하여야 합니다.")
    End Sub

    Public Function CreateReservation(value As RentalOrder) As Long
        Dim actor = _session.RequireUser()
        ValidateOrder(value)
        ' Validation runs before the id check, so a bad order reports its content errors first.
        If value.Id <> 0 Then Throw New UserFriendlyException("신규 예약만 등록할 수 있습니다.")
        Return _repository.SaveReservation(value, actor)
    End Function

    Public Sub UpdateReservation(value As RentalOrder)
        Dim actor = _session.RequireUser()
        ValidateOrder(value)
        If value.Id <= 0 Then Throw New UserFriendlyException("예약을 선택하세요.")
        _repository.SaveReservation(value, actor)
    End Sub

    Public Function GetOrder(id As Long) As RentalOrder
        _session.RequireUser()
        Return _repository.GetOrder(id)
    End Function

    Public Sub Confirm(id As Long, version As Long)
        ' Confirm and dispatch pass a zero fee and a fixed note; only a return supplies a fee.
        _repository.Transition(id, version, "CONFIRM", 0, "계약 확정", _session.RequireUser())
    End Sub

    Public Sub Cancel(id As Long, version As Long, reason As String)
        _repository.Transition(id, version, "CANCEL", 0, Validation.Required(reason, "취소 사유", 400), _session.RequireUser())
    End Sub

    Public Sub Dispatch(id As Long, version As Long)
        _repository.Transition(id, version, "DISPATCH", 0, "전량 출고", _session.RequireUser())
    End Sub

    Public Sub ReturnOrder(id As Long, version As Long, fee As Long, note As String)
        Dim actor = _session.RequireUser()
        Validation.Money(fee, "추가 청구액")
        note = Validation.Required(note, "반납 점검/추가 요금 사유", 1000)
        _repository.Transition(id, version, "RETURN", fee, note, actor)
    End Sub

    Public Function GenerateMonthlyInvoices(month As Date) As Integer
        Dim actor = _session.RequireUser()
        ' Any date is reduced to the first day of its month; the current month is allowed and a
        ' later month is refused.
        Dim monthStart As New Date(month.Year, month.Month, 1)
        If monthStart > Date.Today Then Throw New UserFriendlyException("미래 월은 청구할 수 없습니다.")
        Return _repository.GenerateMonthlyInvoices(monthStart, actor)
    End Function

    ''' <summary>
    ''' Returns 0 when the order does not overlap the month. Example: price 30,000, quantity 2,
    ''' order from 10 March to 20 April, month March: days 10 to 31 make 22, and 60,000 × 22 / 31 =
    ''' 42,580.6, which rounds to 42,581.
    ''' </summary>
    Public Shared Function MonthlyAmount(price As Long, quantity As Integer, startDay As Date, endDay As Date, month As Date) As Long
        Dim monthStart As New Date(month.Year, month.Month, 1)
        Dim monthEnd = monthStart.AddMonths(1).AddDays(-1)
        Dim first = If(startDay.Date > monthStart, startDay.Date, monthStart)
        Dim last = If(endDay.Date < monthEnd, endDay.Date, monthEnd)
        If last < first Then Return 0
        Dim days = (last - first).Days + 1
        ' Round only once per line/month calculation.
        Return CLng(Math.Round((CDec(price) * quantity * days) / Date.DaysInMonth(month.Year, month.Month), 0, MidpointRounding.AwayFromZero))
    End Function

    Public Function RecordPayment(invoiceId As Long, amount As Long, method As String, note As String) As Long
        Dim actor = _session.RequireUser()
        Validation.Money(amount, "수납액")
        ' Zero is refused explicitly here, on top of the money check.
        If amount = 0 Then Throw New UserFriendlyException("수납액은 1원 이상이어야 합니다.")
        Validation.Choice(method, "결제 수단", "CASH", "TRANSFER", "CARD", "OTHER")
        Return _repository.RecordPayment(invoiceId, amount, method, Validation.OptionalText(note, "결제 메모", 400), actor)
    End Function

    Public Sub VoidPayment(id As Long, reason As String)
        Dim actor = _session.RequireAdministrator()
        _repository.VoidPayment(id, Validation.Required(reason, "수납 취소 사유", 400), actor)
    End Sub

    Public Function ReadOrders(stage As String, keyword As String) As DataTable
        _session.RequireUser()
        Return _repository.ReadOrders(stage, Validation.OptionalText(keyword, "검색어", 100))
    End Function

    Public Function ReadInvoices(keyword As String) As DataTable
        _session.RequireUser()
        Return _repository.ReadInvoices(Validation.OptionalText(keyword, "검색어", 100))
    End Function

    Public Function ReadPayments(invoiceId As Long) As DataTable
        _session.RequireUser()
        Return _repository.ReadPayments(invoiceId)
    End Function

    Public Function ReadEvents(orderId As Long) As DataTable
        _session.RequireUser()
        Return _repository.ReadEvents(orderId)
    End Function

    Public Function AssetChoices(productId As Long) As List(Of LookupItem)
        _session.RequireUser()
        Return _repository.AssetChoices(productId)
    End Function
End Class

End Namespace
