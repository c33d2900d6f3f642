' Keeps rental orders moving from reservation to contract, dispatch and return, and handles the
' invoices and payments linked to them, all in SQLite through the Sql helper. Each write runs
' inside a DatabaseManager.InTransaction lambda. The lambda loads the order with LoadOrder, checks
' its status and RowVersion, and then runs updates guarded by that same RowVersion, so a
' concurrent change makes the guarded update match no row. ValidateAvailability and PeakReserved
' keep bookings within stock for quantity products and stop serial assets from being booked twice,
' and ChangeInventory moves stock or asset status at dispatch and return. Dates are stored as
' yyyy-MM-dd text, and the stock and asset queries look only at branch 1.
Imports System.Data.SQLite
Imports System.Globalization
Imports RentalManager.Common
Imports RentalManager.Core.Contracts
Imports RentalManager.Core.Models
Imports RentalManager.Core.Services
Imports RentalManager.Data.Database

Namespace Repositories
    ''' <summary>
    ''' Holds no state beyond the DatabaseManager. Read methods open their own connection for each
    ''' call, while write methods get a connection and transaction from InTransaction and pass both
    ''' to every helper so all statements share one transaction.
    ''' </summary>
    Public NotInheritable Class RentalRepository
        Implements IRentalRepository

        Private ReadOnly _database As DatabaseManager

        Public Sub New(database As DatabaseManager)
            _database = database
        End Sub

        Private Shared Function DayText(value As Date) As String
            Return value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Reverses DayText. ParseExact throws on any stored value that is not exactly yyyy-MM-dd,
        ''' so every date column read here must be in that form.
        ''' </summary>
        Private Shared Function ReadDay(value As String) As Date
            Return Date.ParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Builds a full RentalOrder with its lines on the caller's connection and transaction, so
        ''' reads made inside a write see that transaction's earlier changes. Exactly one order row
        ''' must exist; otherwise a user-facing error is raised. A NULL DispatchedDate or
        ''' ReturnedDate leaves the property unset, and a NULL AssetId becomes 0, the value
        ''' SaveReservation turns back into NULL.
        ''' </summary>
        Private Shared Function LoadOrder(c As SQLiteConnection, t As SQLiteTransaction, id As Long) As RentalOrder
            Dim row = Sql.Table(c, t, "SELECT * FROM RentalOrders WHERE Id=@id", "@id", id)
            If row.Rows.Count <> 1 Then Throw New UserFriendlyException("예약/계약을 찾을 수 없습니다.")
            With row.Rows(0)
                Dim order As New RentalOrder With {
                    .Id = id, .RowVersion = Sql.Number(row.Rows(0), "RowVersion"), .OrderCode = Sql.Text(row.Rows(0), "OrderCode"),
                    .ContractCode = Sql.Text(row.Rows(0), "ContractCode"), .CustomerId = Sql.Number(row.Rows(0), "CustomerId"),
                    .CustomerName = Sql.Text(row.Rows(0), "CustomerName"), .StartDate = ReadDay(Sql.Text(row.Rows(0), "StartDate")),
                    .EndDate = ReadDay(Sql.Text(row.Rows(0), "EndDate")), .Status = Sql.Text(row.Rows(0), "Status"),
                    .BillingMode = Sql.Text(row.Rows(0), "BillingMode"), .Memo = Sql.Text(row.Rows(0), "Memo")}
                If Not row.Rows(0).IsNull("DispatchedDate") Then order.DispatchedDate = ReadDay(Sql.Text(row.Rows(0), "DispatchedDate"))
                If Not row.Rows(0).IsNull("ReturnedDate") Then order.ReturnedDate = ReadDay(Sql.Text(row.Rows(0), "ReturnedDate"))
                ' Lines load in Id order, which is the order SaveReservation inserted them in.
                For Each line As DataRow In Sql.Table(c, t, "SELECT * FROM RentalLines WHERE OrderId=@id ORDER BY Id", "@id", id).Rows
                    order.Lines.Add(New RentalLine With {
                        .ProductId = Sql.Number(line, "ProductId"), .ProductName = Sql.Text(line, "ProductName"),
                        .AssetId = If(line.IsNull("AssetId"), 0, Sql.Number(line, "AssetId")),
                        .AssetCode = Sql.Text(line, "AssetCode"), .Quantity = CInt(Sql.Number(line, "Quantity")),
                        .UnitPrice = Sql.Number(line, "UnitPrice")})
                Next
                Return order
            End With
        End Function

        Public Function GetOrder(id As Long) As RentalOrder Implements IRentalRepository.GetOrder
            ' Uses a short-lived connection and reads outside any transaction by passing Nothing
            ' for it.
            Using c = _database.OpenConnection() : Return LoadOrder(c, Nothing, id) : End Using
        End Function

        ''' <summary>
        ''' Creates a reservation when Id is 0, edits it when Id is above 0, and returns its id. An
        ''' edit is allowed only while the stored order is still RESERVED and the caller's
        ''' RowVersion matches, so a confirmed contract or a stale screen is rejected before
        ''' anything is written.
        ''' </summary>
        Public Function SaveReservation(value As RentalOrder, actorId As Long) As Long Implements IRentalRepository.SaveReservation
            Return _database.InTransaction(Function(c, t)
                                               Dim id = value.Id
                                               If id > 0 Then
                                                   Dim old = LoadOrder(c, t, id)
                                                   If old.Status <> "RESERVED" OrElse old.RowVersion <> value.RowVersion Then
                                                       Throw New UserFriendlyException("예약 상태가 변경되었습니다. 새로고침하세요. 확정 계약은 수정할 수 없습니다.")
                                                   End If
                                               End If
                                               ' Copies the customer name from Customers onto the
                                               ' order. Only customers that are not soft-deleted
                                               ' qualify, and a missing row leaves the scalar as
                                               ' Nothing.
                                               Dim customerName = Sql.Scalar(c, t, "SELECT CustomerName FROM Customers WHERE Id=@id AND IsDeleted=0", "@id", value.CustomerId)
                                               If customerName Is Nothing Then Throw New UserFriendlyException("사용 중인 고객을 선택하세요.")
                                               ' Besides checking stock and asset overlap, this
                                               ' fills ProductName and AssetCode on value's lines
                                               ' from the database, and the line inserts below
                                               ' store those filled values.
                                               ValidateAvailability(c, t, value)
                                               If id = 0 Then
                                                   ' New orders get an R-prefixed code from
                                                   ' Sql.NextCode. The insert sets neither Status nor
                                                   ' RowVersion.
                                                   Sql.Execute(c, t, "INSERT INTO RentalOrders(OrderCode,CustomerId,CustomerName,StartDate,EndDate,BillingMode,Memo) VALUES(@code,@customer,@name,@start,@end,@mode,@memo)",
                                                               "@code", Sql.NextCode(c, t, "R"), "@customer", value.CustomerId, "@name", customerName,
                                                               "@start", DayText(value.StartDate), "@end", DayText(value.EndDate), "@mode", value.BillingMode, "@memo", value.Memo)
                                                   ' last_insert_rowid is tracked per connection, so
                                                   ' reading it on the same connection right after the
                                                   ' insert gives this order's id.
                                                   id = CLng(Sql.Scalar(c, t, "SELECT last_insert_rowid()"))
                                               Else
                                                   ' The WHERE clause repeats the RowVersion and
                                                   ' RESERVED checks, so a change committed after the
                                                   ' LoadOrder check makes this update match no row.
                                                   ' The affected-row count goes to Sql.ExpectSingle.
                                                   ' Bumping RowVersion makes any other open copy of
                                                   ' the order stale.
                                                   Sql.ExpectSingle(Sql.Execute(c, t, "UPDATE RentalOrders SET CustomerId=@customer,CustomerName=@name,StartDate=@start,EndDate=@end,BillingMode=@mode,Memo=@memo,RowVersion=RowVersion+1,UpdatedAt=@now WHERE Id=@id AND RowVersion=@v AND Status='RESERVED'",
                                                               "@customer", value.CustomerId, "@name", customerName, "@start", DayText(value.StartDate), "@end", DayText(value.EndDate),
                                                               "@mode", value.BillingMode, "@memo", value.Memo, "@now", DbTime.UtcText(), "@id", id, "@v", value.RowVersion))
                                                   ' An edit replaces all lines: the old lines are
                                                   ' deleted and the current list is inserted again
                                                   ' below, so line ids change on every save.
                                                   Sql.Execute(c, t, "DELETE FROM RentalLines WHERE OrderId=@id", "@id", id)
                                               End If
                                               For Each line In value.Lines
                                                   ' An AssetId of 0 is stored as NULL, which LoadOrder
                                                   ' maps back to 0.
                                                   Sql.Execute(c, t, "INSERT INTO RentalLines(OrderId,ProductId,ProductName,AssetId,AssetCode,Quantity,UnitPrice) VALUES(@o,@p,@name,@asset,@code,@qty,@price)",
                                                               "@o", id, "@p", line.ProductId, "@name", line.ProductName, "@asset", If(line.AssetId = 0, DBNull.Value, CObj(line.AssetId)), "@code", line.AssetCode,
                                                               "@qty", line.Quantity, "@price", line.UnitPrice)
                                               Next
                                               ' value.Id still holds the caller's original id, so
                                               ' 0 means this call inserted the order and the event
                                               ' is CREATE; any other value gives EDIT.
                                               AddEvent(c, t, id, If(value.Id = 0, "CREATE", "EDIT"), "예약 " & If(value.Id = 0, "등록", "수정"), actorId)
                                               Return id
                                           End Function)
        End Function

        ''' <summary>
        ''' Records each order event twice: once as a RentalEvents row that ReadEvents shows, and
        ''' once as an audit entry whose action gets a RENTAL_ prefix, so CONFIRM becomes
        ''' RENTAL_CONFIRM.
        ''' </summary>
        Private Shared Sub AddEvent(c As SQLiteConnection, t As SQLiteTransaction, id As Long, action As String, note As String, actor As Long)
            Sql.Execute(c, t, "INSERT INTO RentalEvents(OrderId,EventType,Description,UserId) VALUES(@id,@action,@note,@user)", "@id", id, "@action", action, "@note", note, "@user", actor)
            Sql.Audit(c, t, actor, "RENTAL_" & action, "RENTAL", id, note)
        End Sub

        ''' <summary>
        ''' Moves an order one step. CONFIRM goes from RESERVED to CONTRACTED, CANCEL from RESERVED
        ''' or CONTRACTED to CANCELLED, DISPATCH from CONTRACTED to DISPATCHED, and RETURN from
        ''' DISPATCHED to RETURNED. Each branch checks the current status and runs its side effects,
        ''' then one guarded update at the end sets the status. Any other action string throws
        ''' ArgumentOutOfRangeException.
        ''' </summary>
        Public Sub Transition(id As Long, version As Long, action As String, fee As Long, note As String, actorId As Long) Implements IRentalRepository.Transition
            _database.InTransaction(Function(c, t)
                                        Dim order = LoadOrder(c, t, id)
                                        ' The caller's version must match before any side effect
                                        ' runs, and the final update repeats the same check as
                                        ' part of the write.
                                        If order.RowVersion <> version Then Throw New UserFriendlyException("다른 작업으로 상태가 변경되었습니다. 새로고침하세요.")
                                        Dim targetStatus As String
                                        Select Case action
                                            Case "CONFIRM"
                                                If order.Status <> "RESERVED" Then Throw New UserFriendlyException("예약 상태에서만 계약을 확정할 수 있습니다.")
                                                ' Availability is checked again at confirmation
                                                ' because other reservations may have taken the
                                                ' stock or asset since this one was saved. The
                                                ' order's own lines are excluded by its id.
                                                ValidateAvailability(c, t, order)
                                                targetStatus = "CONTRACTED"
                                                ' The contract code is assigned only at
                                                ' confirmation, and the contracts list in ReadOrders
                                                ' filters on it. This update leaves RowVersion
                                                ' alone, so the final version-guarded update still
                                                ' matches.
                                                Sql.Execute(c, t, "UPDATE RentalOrders SET ContractCode=@code WHERE Id=@id", "@code", Sql.NextCode(c, t, "C"), "@id", id)
                                            Case "CANCEL"
                                                ' Cancelling before dispatch moves no stock or
                                                ' assets, because ChangeInventory runs only at
                                                ' dispatch and return.
                                                If order.Status <> "RESERVED" AndAlso order.Status <> "CONTRACTED" Then Throw New UserFriendlyException("출고 전 예약/계약만 취소할 수 있습니다.")
                                                targetStatus = "CANCELLED"
                                            Case "DISPATCH"
                                                If order.Status <> "CONTRACTED" Then Throw New UserFriendlyException("확정된 계약만 출고할 수 있습니다.")
                                                ' Dispatch must fall within the booked period,
                                                ' inclusive at both ends, judged by the local clock;
                                                ' for example, a booking that ended yesterday can no
                                                ' longer be dispatched.
                                                If Date.Today < order.StartDate OrElse Date.Today > order.EndDate Then Throw New UserFriendlyException("예약 기간 안에서만 출고할 수 있습니다. 기간이 잘못되었다면 출고 전 계약을 취소하고 다시 등록하세요.")
                                                ' Checked again right before stock moves; for serial
                                                ' assets this also confirms the asset is still
                                                ' AVAILABLE.
                                                ValidateAvailability(c, t, order)
                                                ChangeInventory(c, t, order, False, actorId)
                                                targetStatus = "DISPATCHED"
                                                Sql.Execute(c, t, "UPDATE RentalOrders SET DispatchedDate=@day WHERE Id=@id", "@day", DayText(Date.Today), "@id", id)
                                                ' Period-total billing invoices the full amount at
                                                ' dispatch, due the same day. For example, lines of
                                                ' 3 × 10,000 and 1 × 50,000 give one ONCE invoice of
                                                ' 80,000.
                                                If order.BillingMode = "ONCE" Then CreateInvoice(c, t, id, "ONCE", "ONCE", "기간 대여료",
                                                    order.Lines.Sum(Function(l) l.UnitPrice * l.Quantity), Date.Today, actorId)
                                            Case "RETURN"
                                                If order.Status <> "DISPATCHED" Then Throw New UserFriendlyException("출고된 계약만 반납할 수 있습니다.")
                                                ' The DISPATCH branch sets DispatchedDate together
                                                ' with the DISPATCHED status, so .Value is expected
                                                ' to exist here. A today earlier than the dispatch
                                                ' date means the PC clock is behind.
                                                If order.DispatchedDate.Value > Date.Today Then Throw New UserFriendlyException("반납일이 출고일보다 빠릅니다. PC 날짜를 확인하세요.")
                                                ' Undoes the dispatch: serial assets go from RENTED
                                                ' to AVAILABLE and quantities are added back to
                                                ' stock.
                                                ChangeInventory(c, t, order, True, actorId)
                                                targetStatus = "RETURNED"
                                                Sql.Execute(c, t, "UPDATE RentalOrders SET ReturnedDate=@day WHERE Id=@id", "@day", DayText(Date.Today), "@id", id)
                                                ' A positive fee becomes a separate EXTRA invoice
                                                ' described by the note and due today; a fee of zero
                                                ' or less creates nothing.
                                                If fee > 0 Then CreateInvoice(c, t, id, "EXTRA", "RETURN", note, fee, Date.Today, actorId)
                                            Case Else
                                                Throw New ArgumentOutOfRangeException(NameOf(action))
                                        End Select
                                        ' The one status write for every action. It is guarded by
                                        ' the version read at the start, bumps that version, and
                                        ' sends its affected-row count to Sql.ExpectSingle.
                                        Sql.ExpectSingle(Sql.Execute(c, t, "UPDATE RentalOrders SET Status=@status,RowVersion=RowVersion+1,UpdatedAt=@now WHERE Id=@id AND RowVersion=@version",
                                            "@status", targetStatus, "@now", DbTime.UtcText(), "@id", id, "@version", version))
                                        AddEvent(c, t, id, action, note, actorId)
                                        ' The lambda must return a value for InTransaction; the
                                        ' result is not used.
                                        Return True
                                    End Function)
        End Sub

        ''' <summary>
        ''' Returns a display table for one screen stage. It filters by a fixed SQL fragment chosen
        ''' from stage, and by keyword matched with instr against order code, contract code,
        ''' customer name and memo. The keyword is bound as a parameter, only the known filter
        ''' strings are concatenated, and an unknown stage throws.
        ''' </summary>
        Public Function ReadOrders(stage As String, keyword As String) As DataTable Implements IRentalRepository.ReadOrders
            Dim filter As String
            Select Case stage
                Case "reservations" : filter = "o.Status IN('RESERVED','CANCELLED')"
                ' Contracts means any order that was ever confirmed, whatever its current status,
                ' since only CONFIRM sets ContractCode.
                Case "contracts" : filter = "o.ContractCode IS NOT NULL"
                Case "dispatch" : filter = "o.Status='CONTRACTED'"
                Case "returns" : filter = "o.Status IN('DISPATCHED','RETURNED')"
                Case "all" : filter = "1=1"
                Case Else : Throw New ArgumentOutOfRangeException(NameOf(stage))
            End Select
            Using c = _database.OpenConnection()
                ' The Korean aliases become the column captions. The amount column sums quantity
                ' times unit price for each order, and the notice column flags dispatched orders
                ' whose EndDate is before today, compared as yyyy-MM-dd text. Id, RowVersion and
                ' StatusCode are included so callers can pass the version back to Transition.
                Return Sql.Table(c, Nothing, "SELECT o.Id,o.RowVersion,o.Status AS StatusCode,o.OrderCode AS 예약번호,COALESCE(o.ContractCode,'') AS 계약번호,o.CustomerName AS 고객명," &
                    "CASE o.Status WHEN 'RESERVED' THEN '예약' WHEN 'CONTRACTED' THEN '계약확정' WHEN 'DISPATCHED' THEN '대여중' WHEN 'RETURNED' THEN '반납완료' ELSE '취소' END AS 상태," &
                    "o.StartDate AS 시작일,o.EndDate AS 반납예정일,CASE o.BillingMode WHEN 'MONTH' THEN '월 후불' ELSE '기간 총액' END AS 청구방식," &
                    "(SELECT SUM(Quantity*UnitPrice) FROM RentalLines WHERE OrderId=o.Id) AS 계약금액," &
                    "CASE WHEN o.Status='DISPATCHED' AND o.EndDate<@today THEN '반납 지연' ELSE '' END AS 안내 " &
                    "FROM RentalOrders o WHERE " & filter & " AND (instr(o.OrderCode,@q)>0 OR instr(COALESCE(o.ContractCode,''),@q)>0 OR instr(o.CustomerName,@q)>0 OR instr(o.Memo,@q)>0) ORDER BY o.Id DESC",
                    "@q", keyword, "@today", DayText(Date.Today))
            End Using
        End Function

        Public Function ReadEvents(orderId As Long) As DataTable Implements IRentalRepository.ReadEvents
            Using c = _database.OpenConnection()
                ' Lists an order's events newest first with the acting user's name. The inner join
                ' drops any event whose UserId has no Users row.
                Return Sql.Table(c, Nothing, "SELECT e.CreatedAt AS 처리일시,e.Description AS 처리내용,u.UserName AS 담당자 FROM RentalEvents e JOIN Users u ON u.Id=e.UserId WHERE e.OrderId=@id ORDER BY e.Id DESC", "@id", orderId)
            End Using
        End Function

        ''' <summary>
        ''' Offers the assets of one product that are AVAILABLE in branch 1 right now, labelled as
        ''' asset code and serial number joined by a slash and sorted by code. Only the current
        ''' status is checked here; ValidateAvailability checks date overlap later.
        ''' </summary>
        Public Function AssetChoices(productId As Long) As List(Of LookupItem) Implements IRentalRepository.AssetChoices
            Dim result As New List(Of LookupItem)
            Using c = _database.OpenConnection()
                For Each row As DataRow In Sql.Table(c, Nothing,
                    "SELECT Id,AssetCode,SerialNumber FROM Assets WHERE ProductId=@p AND BranchId=1 AND AssetStatus='AVAILABLE' ORDER BY AssetCode", "@p", productId).Rows
                    result.Add(New LookupItem With {.Id = Sql.Number(row, "Id"), .Name = Sql.Text(row, "AssetCode") & " / " & Sql.Text(row, "SerialNumber")})
                Next
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Finds the largest total quantity of a product booked on any single day between startDay
        ''' and endDay by RESERVED or CONTRACTED orders other than excludeId. Dispatched orders are
        ''' left out because ChangeInventory has already taken their quantity out of StockQty.
        ''' </summary>
        Private Shared Function PeakReserved(c As SQLiteConnection, t As SQLiteTransaction, productId As Long, startDay As Date, endDay As Date, excludeId As Long) As Long
            Dim deltas As New SortedDictionary(Of Date, Long)
            For Each row As DataRow In Sql.Table(c, t,
                "SELECT o.StartDate,o.EndDate,l.Quantity FROM RentalLines l JOIN RentalOrders o ON o.Id=l.OrderId WHERE l.ProductId=@p AND o.Id<>@id AND " &
                "o.Status IN('RESERVED','CONTRACTED') AND o.StartDate<=@end AND o.EndDate>=@start", "@p", productId, "@id", excludeId,
                "@end", DayText(endDay), "@start", DayText(startDay)).Rows
                Dim start = ReadDay(Sql.Text(row, "StartDate")), finish = ReadDay(Sql.Text(row, "EndDate"))
                ' Each booking is clipped to the window, so days outside it cannot raise the peak.
                If start < startDay Then start = startDay
                If finish > endDay Then finish = endDay
                ' Sweep line: add the quantity on the first day and subtract it on the day after
                ' the last day, keyed by date in sorted order.
                If Not deltas.ContainsKey(start) Then deltas(start) = 0
                deltas(start) += Sql.Number(row, "Quantity")
                Dim after = finish.AddDays(1)
                If Not deltas.ContainsKey(after) Then deltas(after) = 0
                deltas(after) -= Sql.Number(row, "Quantity")
            Next
            ' A running sum over the dates in order gives the booked total from each date onward,
            ' and its maximum is the peak. Example: 2 units on days 1–3 and 1 unit on days 3–5
            ' give deltas +2 at day 1, +1 at day 3, −2 at day 4 and −1 at day 6. The running
            ' totals are 2, 3, 1, 0, so the peak is 3. With no rows the peak is 0.
            Dim current As Long, peak As Long
            For Each pair In deltas
                current += pair.Value
                peak = Math.Max(peak, current)
            Next
            Return peak
        End Function

        ''' <summary>
        ''' Refuses a new stock figure below what RESERVED or CONTRACTED orders need on their
        ''' busiest day. The window runs from today to eleven years ahead, and 0 is passed as the
        ''' excluded id.
        ''' </summary>
        Friend Shared Sub EnsureStockAdjustment(c As SQLiteConnection, t As SQLiteTransaction, productId As Long, newQty As Long)
            If newQty < PeakReserved(c, t, productId, Date.Today, Date.Today.AddYears(11), 0) Then
                Throw New UserFriendlyException("예약/계약에 필요한 재고보다 적어집니다. 해당 예약을 먼저 취소 또는 수정하세요.")
            End If
        End Sub

        ''' <summary>
        ''' Blocks moving an asset to any status other than AVAILABLE while it is on a RESERVED or
        ''' CONTRACTED order that ends today or later. Dispatched orders are not counted here.
        ''' </summary>
        Friend Shared Sub EnsureAssetChange(c As SQLiteConnection, t As SQLiteTransaction, assetId As Long, newStatus As String)
            If newStatus <> "AVAILABLE" AndAlso CLng(Sql.Scalar(c, t,
                "SELECT COUNT(*) FROM RentalLines l JOIN RentalOrders o ON o.Id=l.OrderId WHERE l.AssetId=@asset AND o.Status IN('RESERVED','CONTRACTED') AND o.EndDate>=@today",
                "@asset", assetId, "@today", DayText(Date.Today))) > 0 Then
                Throw New UserFriendlyException("예약/계약에 연결된 자산입니다. 예약을 먼저 취소 또는 수정하세요.")
            End If
        End Sub

        ''' <summary>
        ''' Checks each line of the order against current product, stock and asset data and throws
        ''' on the first problem. Products must be active and not deleted. It also writes
        ''' ProductName onto each line, and AssetCode for serial products, so callers save fresh
        ''' values.
        ''' </summary>
        Private Shared Sub ValidateAvailability(c As SQLiteConnection, t As SQLiteTransaction, order As RentalOrder)
            For Each line In order.Lines
                Dim productRow = Sql.Table(c, t, "SELECT ProductName,InventoryMode FROM Products WHERE Id=@p AND IsActive=1 AND IsDeleted=0", "@p", line.ProductId)
                If productRow.Rows.Count <> 1 Then Throw New UserFriendlyException("사용 중지되거나 보관된 상품은 예약/출고할 수 없습니다.")
                line.ProductName = Sql.Text(productRow.Rows(0), "ProductName")
                ' SERIAL products are tracked per asset. Each line needs a chosen asset and a
                ' quantity of exactly 1, and the asset must belong to the product, be in branch 1
                ' and be AVAILABLE now.
                If Sql.Text(productRow.Rows(0), "InventoryMode") = "SERIAL" Then
                    If line.AssetId <= 0 OrElse line.Quantity <> 1 Then Throw New UserFriendlyException("개별 자산 상품은 자산을 선택하고 수량을 1로 입력하세요.")
                    Dim assetRow = Sql.Table(c, t, "SELECT AssetCode FROM Assets WHERE Id=@a AND ProductId=@p AND BranchId=1 AND AssetStatus='AVAILABLE'", "@a", line.AssetId, "@p", line.ProductId)
                    If assetRow.Rows.Count <> 1 Then Throw New UserFriendlyException(line.ProductName & ": 출고 가능한 자산이 아닙니다. 미반납/점검 상태를 확인하세요.")
                    line.AssetCode = Sql.Text(assetRow.Rows(0), "AssetCode")
                    ' The asset clashes with any other order that has it DISPATCHED, whatever its
                    ' dates, or that has it RESERVED or CONTRACTED for an overlapping period.
                    ' Ranges are inclusive, so an order ending on the day another starts counts as
                    ' a clash.
                    Dim overlap = CLng(Sql.Scalar(c, t, "SELECT COUNT(*) FROM RentalLines l JOIN RentalOrders o ON o.Id=l.OrderId WHERE l.AssetId=@a AND o.Id<>@id AND " &
                        "(o.Status='DISPATCHED' OR (o.Status IN('RESERVED','CONTRACTED') AND o.StartDate<=@end AND o.EndDate>=@start))",
                        "@a", line.AssetId, "@id", order.Id, "@end", DayText(order.EndDate), "@start", DayText(order.StartDate)))
                    If overlap > 0 Then Throw New UserFriendlyException(line.AssetCode & ": 해당 기간에 다른 예약/대여가 있습니다.")
                Else
                    ' Quantity products must not name an asset, which keeps ChangeInventory's
                    ' AssetId test in line with InventoryMode.
                    If line.AssetId <> 0 Then Throw New UserFriendlyException("수량 관리 상품에는 개별 자산을 지정할 수 없습니다.")
                    ' A missing stock row counts as 0 stock.
                    Dim stock = Convert.ToInt64(Sql.Scalar(c, t, "SELECT COALESCE((SELECT StockQty FROM ProductStocks WHERE ProductId=@p AND BranchId=1),0)", "@p", line.ProductId))
                    ' The peak of other bookings over this order's dates, plus this line's
                    ' quantity.
                    Dim peak = PeakReserved(c, t, line.ProductId, order.StartDate.Date, order.EndDate.Date, order.Id) + line.Quantity
                    ' The message shows what could still be booked: stock minus the other
                    ' bookings' peak, never below 0. Example: stock 5, other peak 3 and a request
                    ' of 4 give a peak of 7, which is above 5, so the message offers 2.
                    If peak > stock Then Throw New UserFriendlyException(line.ProductName & ": 기간 중 재고가 부족합니다. 최대 예약 가능 수량: " & Math.Max(0L, stock - peak + line.Quantity).ToString())
                End If
            Next
        End Sub

        ''' <summary>
        ''' Applies dispatch (returning False) or return (returning True). Lines with an asset
        ''' switch that asset between AVAILABLE and RENTED, and other lines change the branch-1
        ''' StockQty by their quantity. Each change also writes a history or movement row whose
        ''' reason is the contract code plus a return or dispatch word.
        ''' </summary>
        Private Shared Sub ChangeInventory(c As SQLiteConnection, t As SQLiteTransaction, order As RentalOrder, returning As Boolean, actor As Long)
            For Each line In order.Lines
                If line.AssetId > 0 Then
                    Dim beforeStatus = If(returning, "RENTED", "AVAILABLE")
                    Dim afterStatus = If(returning, "AVAILABLE", "RENTED")
                    ' The update matches only when the asset is in the expected starting status,
                    ' so an asset in any other status changes no row and that count goes to
                    ' Sql.ExpectSingle.
                    Sql.ExpectSingle(Sql.Execute(c, t, "UPDATE Assets SET AssetStatus=@after,RowVersion=RowVersion+1,UpdatedAt=@now WHERE Id=@id AND AssetStatus=@before",
                        "@after", afterStatus, "@now", DbTime.UtcText(), "@id", line.AssetId, "@before", beforeStatus))
                    Sql.Execute(c, t, "INSERT INTO AssetStatusHistory(AssetId,PreviousStatus,NewStatus,Reason,UserId) VALUES(@id,@before,@after,@reason,@user)",
                        "@id", line.AssetId, "@before", beforeStatus, "@after", afterStatus, "@reason", order.ContractCode & If(returning, " 반납", " 출고"), "@user", actor)
                Else
                    Dim oldQty = Convert.ToInt64(Sql.Scalar(c, t, "SELECT StockQty FROM ProductStocks WHERE ProductId=@p AND BranchId=1", "@p", line.ProductId))
                    Dim delta = If(returning, line.Quantity, -line.Quantity)
                    ' Example: stock 10 and dispatching 3 give a delta of −3 and a new stock of 7;
                    ' returning 3 instead gives 13. Results below 0 or above 1,000,000 are
                    ' refused.
                    Dim newQty = oldQty + delta
                    If newQty < 0 OrElse newQty > 1000000 Then Throw New UserFriendlyException("출고/반납 후 재고가 허용 범위를 벗어납니다.")
                    ' StockQty=@old works as compare-and-set: if another change landed after the
                    ' read, the update matches no row instead of overwriting that change.
                    Sql.ExpectSingle(Sql.Execute(c, t, "UPDATE ProductStocks SET StockQty=@qty,RowVersion=RowVersion+1,UpdatedAt=@now WHERE ProductId=@p AND BranchId=1 AND StockQty=@old",
                        "@qty", newQty, "@now", DbTime.UtcText(), "@p", line.ProductId, "@old", oldQty))
                    Sql.Execute(c, t, "INSERT INTO StockMovements(ProductId,BranchId,Delta,OldQty,NewQty,Reason,UserId) VALUES(@p,1,@delta,@old,@new,@reason,@user)",
                        "@p", line.ProductId, "@delta", delta, "@old", oldQty, "@new", newQty, "@reason", order.ContractCode & If(returning, " 반납", " 출고"), "@user", actor)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Inserts an invoice with an I-prefixed code and its due date as yyyy-MM-dd text, then
        ''' audits it with the new row id and the amount formatted with thousands separators.
        ''' </summary>
        Private Shared Sub CreateInvoice(c As SQLiteConnection, t As SQLiteTransaction, orderId As Long, kind As String, period As String,
            description As String, amount As Long, due As Date, actor As Long)
            Sql.Execute(c, t, "INSERT INTO Invoices(InvoiceCode,OrderId,InvoiceKind,PeriodKey,Description,Amount,DueDate) VALUES(@code,@order,@kind,@period,@description,@amount,@due)",
                "@code", Sql.NextCode(c, t, "I"), "@order", orderId, "@kind", kind, "@period", period, "@description", description, "@amount", amount, "@due", DayText(due))
            ' Read on the same connection right after the insert, so this is the new invoice's id.
            Dim id = CLng(Sql.Scalar(c, t, "SELECT last_insert_rowid()"))
            Sql.Audit(c, t, actor, "INVOICE", "INVOICE", id, description & " / " & amount.ToString("N0") & "원")
        End Sub

        ''' <summary>
        ''' Creates one MONTH invoice for each eligible monthly-billed order in the given month and
        ''' returns how many it made. month is used as the first day as it stands, so it should be
        ''' the first of a month; monthEnd is one month later minus one day.
        ''' </summary>
        Public Function GenerateMonthlyInvoices(month As Date, actorId As Long) As Integer Implements IRentalRepository.GenerateMonthlyInvoices
            Return _database.InTransaction(Function(c, t)
                                               Dim monthEnd = month.AddMonths(1).AddDays(-1)
                                               ' The yyyy-MM key is stored as PeriodKey, and the
                                               ' NOT EXISTS check on it makes a second run for the
                                               ' same month skip orders already invoiced.
                                               Dim key = month.ToString("yyyy-MM", CultureInfo.InvariantCulture)
                                               ' An order qualifies when it was dispatched by month
                                               ' end, is booked to end on or after the first, was
                                               ' not returned before the first, and the month is
                                               ' over or the order is already returned. A month
                                               ' still in progress is therefore billed only for
                                               ' finished rentals.
                                               Dim rows = Sql.Table(c, t, "SELECT Id FROM RentalOrders o WHERE o.BillingMode='MONTH' AND o.Status IN('DISPATCHED','RETURNED') AND " &
                                                   "o.DispatchedDate<=@last AND o.EndDate>=@first AND (o.ReturnedDate IS NULL OR o.ReturnedDate>=@first) AND " &
                                                   "(@last<@today OR o.Status='RETURNED') AND NOT EXISTS(SELECT 1 FROM Invoices i WHERE i.OrderId=o.Id AND i.InvoiceKind='MONTH' AND i.PeriodKey=@period)",
                                                   "@last", DayText(monthEnd), "@first", DayText(month), "@today", DayText(Date.Today), "@period", key)
                                               Dim count As Integer
                                               For Each row As DataRow In rows.Rows
                                                   Dim order = LoadOrder(c, t, Sql.Number(row, "Id"))
                                                   ' Billing stops at the earlier of the booked end and
                                                   ' the actual return; for example, a booking to the
                                                   ' 20th returned on the 12th bills up to the 12th.
                                                   ' Each line's share for the month comes from
                                                   ' RentalService.MonthlyAmount.
                                                   Dim actual = order.EndDate
                                                   If order.ReturnedDate.HasValue AndAlso order.ReturnedDate.Value < actual Then actual = order.ReturnedDate.Value
                                                   Dim amount = order.Lines.Sum(Function(line) RentalService.MonthlyAmount(line.UnitPrice, line.Quantity, order.DispatchedDate.Value, actual, month))
                                                   ' Due seven days after month end, or seven days
                                                   ' after today when the month has not yet ended.
                                                   CreateInvoice(c, t, order.Id, "MONTH", key, key & " 월 대여료 (일할)", amount,
                                                       If(monthEnd >= Date.Today, Date.Today, monthEnd).AddDays(7), actorId)
                                                   count += 1
                                               Next
                                               Return count
                                           End Function)
        End Function

        ''' <summary>
        ''' Records a payment against an invoice after checking that it does not exceed the unpaid
        ''' balance, and returns the new payment id.
        ''' </summary>
        Public Function RecordPayment(invoiceId As Long, amount As Long, method As String, note As String, actorId As Long) As Long Implements IRentalRepository.RecordPayment
            Return _database.InTransaction(Function(c, t)
                                               ' The balance is the invoice amount minus non-voided
                                               ' payments, and Nothing means there is no invoice
                                               ' row. Example: an amount of 100,000 with a 30,000
                                               ' payment and a voided 20,000 payment leaves 70,000.
                                               Dim remain = Sql.Scalar(c, t, "SELECT i.Amount-COALESCE((SELECT SUM(p.Amount) FROM Payments p WHERE p.InvoiceId=i.Id AND p.IsVoided=0),0) FROM Invoices i WHERE i.Id=@id", "@id", invoiceId)
                                               If remain Is Nothing Then Throw New UserFriendlyException("청구서를 찾을 수 없습니다.")
                                               ' The amount must be between 1 and the balance, so
                                               ' zero, negative and over-balance entries are
                                               ' refused, and a fully paid invoice accepts nothing.
                                               If amount <= 0 OrElse amount > CLng(remain) Then Throw New UserFriendlyException("수납액은 미수금 이하로 입력하세요. 현재 미수금: " & CLng(remain).ToString("N0") & "원")
                                               Sql.Execute(c, t, "INSERT INTO Payments(InvoiceId,Amount,Method,Note,UserId) VALUES(@id,@amount,@method,@note,@user)",
                                                           "@id", invoiceId, "@amount", amount, "@method", method, "@note", note, "@user", actorId)
                                               Dim id = CLng(Sql.Scalar(c, t, "SELECT last_insert_rowid()"))
                                               Sql.Audit(c, t, actorId, "PAYMENT", "PAYMENT", id, "수납 " & amount.ToString("N0") & "원 / " & method)
                                               Return id
                                           End Function)
        End Function

        ''' <summary>
        ''' Marks a payment voided instead of deleting it, which returns its amount to the balance
        ''' used by RecordPayment and ReadInvoices. IsVoided=0 in the WHERE clause makes a second
        ''' void of the same payment match no row.
        ''' </summary>
        Public Sub VoidPayment(id As Long, reason As String, actorId As Long) Implements IRentalRepository.VoidPayment
            _database.InTransaction(Function(c, t)
                                        Sql.ExpectSingle(Sql.Execute(c, t, "UPDATE Payments SET IsVoided=1,VoidReason=@reason,VoidedAt=@now,VoidedBy=@user WHERE Id=@id AND IsVoided=0",
                                            "@reason", reason, "@now", DbTime.UtcText(), "@user", actorId, "@id", id))
                                        Sql.Audit(c, t, actorId, "VOID_PAYMENT", "PAYMENT", id, reason)
                                        Return True
                                    End Function)
        End Sub

        ''' <summary>
        ''' Lists invoices with paid and unpaid totals from non-voided payments. The LEFT JOIN keeps
        ''' invoices with no payments and counts them as 0 paid.
        ''' </summary>
        Public Function ReadInvoices(keyword As String) As DataTable Implements IRentalRepository.ReadInvoices
            Using c = _database.OpenConnection()
                ' Status takes the first matching case: fully paid, then overdue when the due date
                ' is before today, then partly paid, else unpaid. A partly paid invoice past its
                ' due date therefore shows as overdue. ONCE and EXTRA invoices show fixed labels
                ' in the period column, while monthly ones show their yyyy-MM key.
                Return Sql.Table(c, Nothing, "SELECT i.Id,o.Id AS OrderId,i.InvoiceCode AS 청구번호,o.ContractCode AS 계약번호,o.CustomerName AS 고객명," &
                    "i.Description AS 청구내용,CASE i.InvoiceKind WHEN 'ONCE' THEN '단기' WHEN 'EXTRA' THEN '추가 요금' ELSE i.PeriodKey END AS 청구기간," &
                    "i.DueDate AS 납기일,i.Amount AS 청구액,COALESCE(p.Paid,0) AS 수납액,i.Amount-COALESCE(p.Paid,0) AS 미수금," &
                    "CASE WHEN i.Amount<=COALESCE(p.Paid,0) THEN '완납' WHEN i.DueDate<@today THEN '연체' WHEN COALESCE(p.Paid,0)>0 THEN '부분수납' ELSE '미수' END AS 상태 " &
                    "FROM Invoices i JOIN RentalOrders o ON o.Id=i.OrderId " &
                    "LEFT JOIN (SELECT InvoiceId,SUM(Amount) AS Paid FROM Payments WHERE IsVoided=0 GROUP BY InvoiceId) p ON p.InvoiceId=i.Id " &
                    "WHERE instr(i.InvoiceCode,@q)>0 OR instr(o.ContractCode,@q)>0 OR instr(o.CustomerName,@q)>0 OR instr(i.PeriodKey,@q)>0 ORDER BY i.Id DESC",
                    "@q", keyword, "@today", DayText(Date.Today))
            End Using
        End Function

        ''' <summary>
        ''' Lists all payments of one invoice newest first, including voided ones with their void
        ''' reason and time. Method codes other than CASH, TRANSFER and CARD show the fallback
        ''' label.
        ''' </summary>
        Public Function ReadPayments(invoiceId As Long) As DataTable Implements IRentalRepository.ReadPayments
            Using c = _database.OpenConnection()
                Return Sql.Table(c, Nothing,
                    "SELECT p.Id,p.CreatedAt AS 결제일시,p.Amount AS 수납액,CASE p.Method WHEN 'CASH' THEN '현금' WHEN 'TRANSFER' THEN '계좌이체' WHEN 'CARD' THEN '카드' ELSE '기타' END AS 결제수단," &
                    "CASE p.IsVoided WHEN 1 THEN '취소' ELSE '정상' END AS 상태,p.Note AS 메모,u.UserName AS 담당자,p.VoidReason AS 취소사유,p.VoidedAt AS 취소일시 FROM Payments p JOIN Users u ON u.Id=p.UserId WHERE p.InvoiceId=@id ORDER BY p.Id DESC",
                    "@id", invoiceId)
            End Using
        End Function
    End Class

End Namespace
