Imports RentalManager.Common
Imports RentalManager.Core
Imports RentalManager.Core.Models
Imports RentalManager.Core.Services
Imports Xunit

Public Class RentalTests
    ''' <summary>
    ''' Builds an order that runs from today for the given number of days, with the given billing
    ''' mode and lines.
    ''' </summary>
    Private Shared Function NewOrder(customerId As Long, days As Integer, mode As String, ParamArray lines As RentalLine()) As RentalOrder
        Return New RentalOrder With {.CustomerId = customerId, .StartDate = Date.Today, .EndDate = Date.Today.AddDays(days), .BillingMode = mode, .Lines = lines.ToList()}
    End Function

    ''' <summary>
    ''' A confirmed and dispatched order of one quantity line, starting today, from 10 in stock.
    ''' </summary>
    Private Shared Function DispatchedOrder(store As Store, days As Integer, mode As String, quantity As Integer, price As Long) As Long
        ' Confirm and Dispatch pass row versions 1 and 2: a new reservation starts at 1 and each
        ' step advances it by one.
        Dim customer = store.AddCustomer("김고객")
        Dim chair = store.AddProduct("의자", "QUANTITY")
        store.Catalog.AdjustStock(chair, 10, "입고")
        Dim id = store.Rentals.CreateReservation(NewOrder(customer, days, mode, New RentalLine With {.ProductId = chair, .Quantity = quantity, .UnitPrice = price}))
        store.Rentals.Confirm(id, 1)
        store.Rentals.Dispatch(id, 2)
        Return id
    End Function

    ''' <summary>
    ''' Finds one order's row in a list result by its Id column. Single fails if the row is missing
    ''' or repeated.
    ''' </summary>
    Private Shared Function Row(table As DataTable, id As Long) As DataRow
        Return table.Rows.Cast(Of DataRow)().Single(Function(r) CLng(r("Id")) = id)
    End Function

    <Fact>
    Public Sub ReservationRunsToContractDispatchAndReturn()
        Dim store As New Store()
        Dim customer = store.AddCustomer("김고객")
        Dim camera = store.AddProduct("카메라", "SERIAL")
        Dim assetId = store.AddAsset(camera, "SN-1")
        Dim chair = store.AddProduct("의자", "QUANTITY")
        store.Catalog.AdjustStock(chair, 10, "입고")

        ' Reserves the camera's only asset, then adds four chairs through an update. The lines
        ' read back in the order they were added.
        Dim id = store.Rentals.CreateReservation(NewOrder(customer, 3, "ONCE", New RentalLine With {.ProductId = camera, .AssetId = assetId, .UnitPrice = 50000}))
        Dim order = store.Rentals.GetOrder(id)
        order.Lines.Add(New RentalLine With {.ProductId = chair, .Quantity = 4, .UnitPrice = 2000})
        store.Rentals.UpdateReservation(order)
        order = store.Rentals.GetOrder(id)
        Assert.Equal(2, order.Lines.Count)
        Assert.Equal("카메라", order.Lines(0).ProductName)
        Assert.Equal("예약", Row(store.Rentals.ReadOrders("reservations", "김"), id)("상태"))

        ' Confirming gives a contract code and status CONTRACTED. After that the reservation can
        ' no longer be edited, and it shows on the dispatch list.
        store.Rentals.Confirm(id, order.RowVersion)
        order = store.Rentals.GetOrder(id)
        Assert.Equal("CONTRACTED", order.Status)
        Assert.NotEqual("", order.ContractCode)
        Assert.Throws(Of UserFriendlyException)(Sub() store.Rentals.UpdateReservation(order))
        Assert.Equal("계약확정", Row(store.Rentals.ReadOrders("dispatch", order.ContractCode), id)("상태"))

        ' Dispatch rents the asset and takes the 4 chairs out of stock (10 to 6). It raises one
        ' one-time invoice of 50000 + 4 × 2000 = 58000.
        store.Rentals.Dispatch(id, order.RowVersion)
        order = store.Rentals.GetOrder(id)
        Assert.Equal("RENTED", store.Catalog.GetAsset(assetId).AssetStatus)
        Assert.Equal(6L, Convert.ToInt64(store.Catalog.ReadList(CatalogList.Stocks, "의자", False).Rows(0)("보유수량")))
        Dim invoices = store.Rentals.ReadInvoices("")
        Assert.Equal(1, invoices.Rows.Count)
        Assert.Equal(58000L, Convert.ToInt64(invoices.Rows(0)("청구액")))
        Assert.Equal("대여중", Row(store.Rentals.ReadOrders("returns", ""), id)("상태"))
        ' The contract HTML escapes the supplier name and shows the code, the status and a total
        ' with thousands separators.
        Dim html = RentalManager.App.Forms.RentalEditors.ContractHtml(order, "<ACME>")
        Assert.Contains("계약번호: " & order.ContractCode & " / 상태: 대여 중", html)
        Assert.Contains("공급자: &lt;ACME&gt;<br>", html)
        Assert.Contains("합계 " & 58000.ToString("N0") & "원", html)

        ' A return without a note is refused. The accepted return frees the asset, restores stock
        ' to 10 and adds a 15000 extra-charge invoice, listed first.
        Assert.Throws(Of UserFriendlyException)(Sub() store.Rentals.ReturnOrder(id, order.RowVersion, 0, ""))
        store.Rentals.ReturnOrder(id, order.RowVersion, 15000, "렌즈 흠집")
        Assert.Equal("AVAILABLE", store.Catalog.GetAsset(assetId).AssetStatus)
        Assert.Equal(10L, Convert.ToInt64(store.Catalog.ReadList(CatalogList.Stocks, "의자", False).Rows(0)("보유수량")))
        invoices = store.Rentals.ReadInvoices("")
        Assert.Equal(2, invoices.Rows.Count)
        Assert.Equal("추가 요금", invoices.Rows(0)("청구기간"))
        Assert.Equal(15000L, Convert.ToInt64(invoices.Rows(0)("청구액")))
        Assert.Equal("반납완료", Row(store.Rentals.ReadOrders("contracts", ""), id)("상태"))
        ' By the end, the order's event log holds five rows.
        Assert.Equal(5, store.Rentals.ReadEvents(id).Rows.Count)
    End Sub

    <Fact>
    Public Sub AvailabilityRefusesOverlapsAndOverbooking()
        Dim store As New Store()
        Dim customer = store.AddCustomer("김고객")
        Dim camera = store.AddProduct("카메라", "SERIAL")
        Dim assetId = store.AddAsset(camera, "SN-1")
        Dim chair = store.AddProduct("의자", "QUANTITY")
        store.Catalog.AdjustStock(chair, 10, "입고")
        ' Books the only camera asset from day 0 to day 5, along with 7 of the 10 chairs.
        store.Rentals.CreateReservation(NewOrder(customer, 5, "ONCE", New RentalLine With {.ProductId = camera, .AssetId = assetId}, New RentalLine With {.ProductId = chair, .Quantity = 7}))

        ' Days 4 to 8 overlap that booking and are refused, while a start on day 6 no longer
        ' overlaps.
        Dim overlap = NewOrder(customer, 2, "ONCE", New RentalLine With {.ProductId = camera, .AssetId = assetId})
        overlap.StartDate = Date.Today.AddDays(4)
        overlap.EndDate = Date.Today.AddDays(8)
        Assert.Contains("다른 예약/대여", Assert.Throws(Of UserFriendlyException)(Function() store.Rentals.CreateReservation(overlap)).Message)
        overlap.StartDate = Date.Today.AddDays(6)
        store.Rentals.CreateReservation(overlap)

        ' Only 10 − 7 = 3 chairs remain free today, so 5 is refused with that maximum stated.
        ' Removing 4 would leave 6, fewer than the 7 booked, so that is refused too.
        Dim tooMany = NewOrder(customer, 1, "ONCE", New RentalLine With {.ProductId = chair, .Quantity = 5})
        Assert.Contains("최대 예약 가능 수량: 3", Assert.Throws(Of UserFriendlyException)(Function() store.Rentals.CreateReservation(tooMany)).Message)
        Assert.Throws(Of UserFriendlyException)(Sub() store.Catalog.AdjustStock(chair, -4, "폐기"))
        Assert.Single(store.Rentals.AssetChoices(camera))
    End Sub

    <Fact>
    Public Sub CancelBeforeDispatchOnly()
        Dim store As New Store()
        Dim customer = store.AddCustomer("김고객")
        Dim chair = store.AddProduct("의자", "QUANTITY")
        store.Catalog.AdjustStock(chair, 10, "입고")
        ' Books all ten chairs. Cancelling needs a reason, a cancelled order cannot be confirmed,
        ' and its chairs can be booked again.
        Dim id = store.Rentals.CreateReservation(NewOrder(customer, 1, "ONCE", New RentalLine With {.ProductId = chair, .Quantity = 10}))
        Assert.Throws(Of UserFriendlyException)(Sub() store.Rentals.Cancel(id, 1, ""))
        store.Rentals.Cancel(id, 1, "고객 요청")
        Assert.Equal("취소", Row(store.Rentals.ReadOrders("reservations", ""), id)("상태"))
        Assert.Throws(Of UserFriendlyException)(Sub() store.Rentals.Confirm(id, 2))
        store.Rentals.CreateReservation(NewOrder(customer, 1, "ONCE", New RentalLine With {.ProductId = chair, .Quantity = 10}))
    End Sub

    <Fact>
    Public Sub PaymentsKeepWithinTheBalanceAndOnlyAdministratorsVoid()
        Dim store As New Store()
        ' Five chairs at 20000 make one invoice of 100000. Paying 60000 leaves 40000 due, so 40001
        ' is refused with that balance and 40000 settles it.
        DispatchedOrder(store, 1, "ONCE", 5, 20000)
        Dim invoiceId = CLng(store.Rentals.ReadInvoices("").Rows(0)("Id"))
        Dim paymentId = store.Rentals.RecordPayment(invoiceId, 60000, "CASH", "")
        Assert.Equal("부분수납", store.Rentals.ReadInvoices("").Rows(0)("상태"))
        Assert.Contains("40,000", Assert.Throws(Of UserFriendlyException)(Function() store.Rentals.RecordPayment(invoiceId, 40001, "CARD", "")).Message)
        store.Rentals.RecordPayment(invoiceId, 40000, "CARD", "")
        Assert.Equal("완납", store.Rentals.ReadInvoices("").Rows(0)("상태"))

        ' Staff cannot void payments. Signed back in as administrator, the void succeeds only once
        ' and returns 60000 to the amount due, and the voided payment is the second row of the
        ' list.
        store.SignInStaff()
        Assert.Throws(Of UserFriendlyException)(Sub() store.Rentals.VoidPayment(paymentId, "착오"))
        store.Session.CurrentUser = store.Authentication.Login("admin", "admin-pass")
        store.Rentals.VoidPayment(paymentId, "착오")
        Assert.Throws(Of UserFriendlyException)(Sub() store.Rentals.VoidPayment(paymentId, "착오"))
        Assert.Equal(60000L, Convert.ToInt64(store.Rentals.ReadInvoices("").Rows(0)("미수금")))
        Assert.Equal("취소", store.Rentals.ReadPayments(invoiceId).Rows(1)("상태"))
    End Sub

    <Fact>
    Public Sub MonthlyBillingProRatesOncePerMonth()
        Dim store As New Store()
        ' A monthly order raises no invoice on dispatch. After the return, generating this month
        ' creates one invoice, and repeating it creates none.
        Dim id = DispatchedOrder(store, 20, "MONTH", 2, 30000)
        Assert.Equal(0, store.Rentals.ReadInvoices("").Rows.Count)
        store.Rentals.ReturnOrder(id, 3, 0, "이상 없음")
        Assert.Equal(1, store.Rentals.GenerateMonthlyInvoices(Date.Today))
        Assert.Equal(0, store.Rentals.GenerateMonthlyInvoices(Date.Today))
        Dim expected = RentalService.MonthlyAmount(30000, 2, Date.Today, Date.Today, Date.Today)
        Assert.Equal(expected, Convert.ToInt64(store.Rentals.ReadInvoices("").Rows(0)("청구액")))
        ' The invoice period is labelled by year and month.
        Assert.Equal(Date.Today.ToString("yyyy-MM"), store.Rentals.ReadInvoices("").Rows(0)("청구기간"))
        ' Generating invoices for next month is refused.
        Assert.Throws(Of UserFriendlyException)(Function() store.Rentals.GenerateMonthlyInvoices(Date.Today.AddMonths(1)))
        ' For 2 units at 30000, 42000 is the 60000 month scaled by 21 of its 30 days, counted from
        ' the rental start to the month's end.
        Assert.Equal(42000L, RentalService.MonthlyAmount(30000, 2, New Date(2026, 11, 10), New Date(2026, 12, 5), New Date(2026, 11, 1)))
    End Sub
End Class
