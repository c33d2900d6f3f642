' Builds a dashboard control with a greeting header, six count tiles, three overview cards (recent
' activity, asset status, alerts), quick-action tiles that open editors, a first-run guide,
' learning cards and a refresh row. The layout is built once in the constructor. RefreshSummary
' fills only the data-bound parts: the tiles, asset overview, activity list, alerts, guide
' visibility and status label. RefreshSummary runs on Load, from the refresh button, and after a
' quick-action editor reports a change. Every page link goes through GoToPage to the optional
' navigate callback, using string keys such as "assets" or "products".
Imports System.Globalization
Imports RentalManager.App.Forms
Imports RentalManager.App.UI
Imports RentalManager.Common
Imports RentalManager.Core
Imports RentalManager.Core.Models

Namespace Controls
Public NotInheritable Class DashboardPage

    ''' <summary>
    ''' _navigate may be Nothing, in which case every tile, card title and button that would
    ''' navigate does nothing when clicked.
    ''' </summary>
    Private ReadOnly _services As AppServices, _editors As Editors, _navigate As Action(Of String)
    ''' <summary>
    ''' Holds the count tiles in the order AddMetric was called; RefreshSummary pairs tile i with
    ''' element i of its values array, so the AddMetric calls and that array must stay in the same
    ''' order.
    ''' </summary>
    Private ReadOnly _metrics As New List(Of DashboardTile)
    ''' <summary>
    ''' _activity and _alerts are emptied and rebuilt on every successful refresh; _guide is only
    ''' shown or hidden.
    ''' </summary>
    Private ReadOnly _feedback As Label, _activity, _alerts As TableLayoutPanel, _overview As AssetOverview, _guide As SurfacePanel
    ''' <summary>
    ''' Read once from the session at construction; it picks both the activity card's content and
    ''' which list RefreshSummary reads.
    ''' </summary>
    Private ReadOnly _isAdministrator As Boolean
    ''' <summary>
    ''' Generation counter for refreshes. If refresh is clicked twice quickly, the first load gets 1
    ''' and the second gets 2. When the first finishes, 1 &lt;&gt; 2, so its result is dropped and
    ''' the newer load wins.
    ''' </summary>
    Private _loadVersion As Integer

    Public Sub New(services As AppServices, editors As Editors, Optional navigate As Action(Of String) = Nothing)
        MyBase.New()
        _services = services : _editors = editors : _navigate = navigate : _isAdministrator = services.Session.IsAdministrator
        ' Declares a 96-DPI design baseline with DPI auto-scaling, so the fixed sizes and paddings
        ' below scale on high-DPI screens.
        AutoScaleDimensions = New SizeF(96, 96) : AutoScaleMode = AutoScaleMode.Dpi : Dock = DockStyle.Fill : AutoScroll = True : BackColor = UiTheme.Canvas : Padding = New Padding(22, 20, 22, 18) : DoubleBuffered = True
        Dim root = UiTheme.Stack(0) : root.Name = "DashboardRoot"

        Dim header As New ScenePanel() With {.Dock = DockStyle.Top, .AutoSize = True, .MinimumSize = New Size(0, 122), .Height = 122, .Padding = New Padding(24, 18, 22, 16), .Margin = New Padding(0, 0, 0, 16)}
        Dim copy = UiTheme.Stack(0)
        Dim greeting = UiTheme.WrappedLabel(services.Session.CurrentUser.UserName & "님, 오늘도 반갑습니다", 21, True) : greeting.Dock = DockStyle.Top
        ' The date is formatted with the ko-KR culture explicitly, so the year, month and weekday
        ' words stay Korean whatever the machine's culture is.
        Dim message = UiTheme.WrappedLabel(Date.Now.ToString("yyyy년 M월 d일 dddd", CultureInfo.GetCultureInfo("ko-KR")) & "  ·  매장 현황을 확인하고 필요한 업무를 시작하세요.", 9.5, False) : message.Dock = DockStyle.Top : message.ForeColor = UiTheme.Muted
        copy.Controls.Add(greeting) : copy.Controls.Add(message) : header.Controls.Add(copy) : root.Controls.Add(header)

        Dim summary As New ResponsiveCardsPanel() With {.Name = "SummaryCards", .MaximumColumns = 6, .MinimumCardWidth = 188, .CardHeight = 130, .Gap = 12, .Margin = New Padding(0, 0, 0, 16)}
        ' Tile order here is customers, products, assets, available assets, service assets,
        ' quantity stock. The last four take their counts from separate summary fields even though
        ' four of them share the "assets" destination.
        AddMetric(summary, "등록 고객", "보관 고객 제외", "customers", UiGlyph.People, UiTheme.Accent)
        AddMetric(summary, "등록 상품", "상품 모델 · 종류", "products", UiGlyph.Box, UiTheme.Purple)
        AddMetric(summary, "실물 자산", "개별 번호로 관리", "assets", UiGlyph.Camera, UiTheme.Teal)
        AddMetric(summary, "대여가능", "현재 상태 기준", "assets", UiGlyph.Check, UiTheme.Green)
        AddMetric(summary, "점검 · 수리", "세척 대기 포함", "assets", UiGlyph.Wrench, UiTheme.Orange)
        AddMetric(summary, "수량 재고", "보유 수량 합계", "stocks", UiGlyph.Layers, Color.FromArgb(97, 146, 202)) : root.Controls.Add(summary)

        Dim overviewCards As New ResponsiveCardsPanel() With {.Name = "OverviewCards", .MinimumCardWidth = 274, .MaximumColumns = 3, .CardHeight = 340, .Gap = 14, .Margin = New Padding(0, 0, 0, 16)}
        Dim activityCard = UiTheme.Card(18)
        ' Administrators see recent audit entries linking to "audit"; other users see products
        ' linking to "products". This matches the list RefreshSummary reads for the same flag.
        Dim activityLayout = CardLayout(activityCard, If(_isAdministrator, "최근 작업 기록", "최근 등록 상품"), UiGlyph.Clock, If(_isAdministrator, "작업 이력", "상품 목록"), If(_isAdministrator, "audit", "products"))
        Dim activityViewport As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Color.White, .Margin = New Padding(0)}
        ' The stack sits inside a scrolling viewport placed in the layout's stretching middle row,
        ' so a long activity list scrolls inside the fixed-height card.
        _activity = UiTheme.Stack(0) : activityViewport.Controls.Add(_activity) : activityLayout.Controls.Add(activityViewport, 0, 1)
        overviewCards.Controls.Add(activityCard)

        Dim stockCard = UiTheme.Card(18)
        Dim overviewLayout = CardLayout(stockCard, "보유 자산 상태", UiGlyph.Chart, "자산 목록", "assets")
        _overview = New AssetOverview() : overviewLayout.Controls.Add(_overview, 0, 1)
        Dim overviewNote = UiTheme.WrappedLabel("등록된 자산의 현재 분포입니다. 기간별 가동률이 아닙니다.", 8.5, False) : overviewNote.Dock = DockStyle.Fill : overviewNote.ForeColor = UiTheme.Muted
        overviewLayout.Controls.Add(overviewNote, 0, 2) : overviewCards.Controls.Add(stockCard)

        ' Empty link and destination make the alert card's title a plain, non-clickable heading.
        Dim alertCard = UiTheme.Card(18) : Dim alertLayout = CardLayout(alertCard, "확인할 항목", UiGlyph.Bell, "", "")
        Dim alertViewport As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Color.White, .Margin = New Padding(0)}
        _alerts = UiTheme.Stack(0) : alertViewport.Controls.Add(_alerts) : alertLayout.Controls.Add(alertViewport, 0, 1) : overviewCards.Controls.Add(alertCard) : root.Controls.Add(overviewCards)

        Dim quickHeader = UiTheme.Label("빠른 시작", 14, True) : quickHeader.Margin = New Padding(2, 4, 0, 10) : root.Controls.Add(quickHeader)
        Dim quickActions As New ResponsiveCardsPanel() With {.Name = "QuickActions", .MaximumColumns = 4, .MinimumCardWidth = 240, .CardHeight = 96, .Gap = 12, .Margin = New Padding(0, 0, 0, 16)}
        ' Each editor gets the owning form and 0L; the page refreshes only when the editor returns
        ' True.
        AddAction(quickActions, "고객 등록", "이름과 연락처부터 간단하게", UiGlyph.People, UiTheme.Accent, Function() _editors.Customer(FindForm(), 0L))
        AddAction(quickActions, "상품 등록", "대여할 모델과 요금을 등록", UiGlyph.Box, UiTheme.Green, Function() _editors.Product(FindForm(), 0L))
        AddAction(quickActions, "실물 자산 등록", "물건마다 관리 번호를 부여", UiGlyph.Camera, UiTheme.Purple, Function() _editors.Asset(FindForm(), 0L))
        AddAction(quickActions, "입고 / 차감", "수량으로 관리하는 물품", UiGlyph.Layers, UiTheme.Orange, Function() _editors.Stock(FindForm(), 0L)) : root.Controls.Add(quickActions)

        ' Starts visible; RefreshSummary hides it once customers, products and some assets or
        ' stock exist.
        _guide = UiTheme.Card(18) : _guide.Dock = DockStyle.Top : _guide.AutoSize = True : _guide.Margin = New Padding(0, 0, 0, 16)
        Dim guide = UiTheme.Stack(0) : guide.BackColor = Color.White : guide.Controls.Add(UiTheme.Label("처음이라면, 세 가지만 준비해 주세요", 12, True))
        Dim guideFlow = UiTheme.WrappedLabel("① 고객 등록   →   ② 상품 종류 등록   →   ③ 실물 자산 또는 보유수량 등록", 9.5, False) : guideFlow.MaximumSize = New Size(1000, 0) : guide.Controls.Add(guideFlow) : _guide.Controls.Add(guide) : root.Controls.Add(_guide)

        Dim learnCards As New ResponsiveCardsPanel() With {.Name = "LearningCards", .MaximumColumns = 3, .MinimumCardWidth = 330, .CardHeight = 196, .Gap = 14, .Margin = New Padding(0, 0, 0, 12)}
        AddGuide(learnCards, "camera", "카메라 한 대도, 꼼꼼하게", "시리얼번호와 보관 위치로\n실제 물건을 구분하세요.", "assets")
        AddGuide(learnCards, "office", "상품과 자산은 달라요", "모델은 상품으로, 보유한 물건은\n실물 자산으로 등록합니다.", "products")
        AddGuide(learnCards, "camp", "많은 물품은 수량으로", "의자·행사 물품처럼 수량으로\n관리하면 더 간편합니다.", "stocks") : root.Controls.Add(learnCards)

        Dim actions = UiTheme.Actions() : Dim refresh = UiTheme.Button("현황 새로고침", False) : UiTheme.SetGlyph(refresh, UiGlyph.Refresh) : AddHandler refresh.Click, Sub() RefreshSummary()
        _feedback = UiTheme.WrappedLabel("현황을 불러오고 있습니다…", 9, False) : _feedback.ForeColor = UiTheme.Muted : _feedback.Margin = New Padding(10, 14, 0, 4)
        actions.Controls.Add(refresh) : actions.Controls.Add(_feedback) : root.Controls.Add(actions)
        Dim policy = UiTheme.WrappedLabel("예약 → 계약 → 출고 → 반납 업무는 왼쪽 렌탈 메뉴에서 처리합니다. 결제 · 미수금과 월 청구도 함께 관리할 수 있습니다.", 9, False)
        policy.ForeColor = UiTheme.Muted : policy.MaximumSize = New Size(1100, 0) : root.Controls.Add(policy) : Controls.Add(root)
        ' The first data load starts on Load rather than in the constructor, so the control is
        ' already in place when results come back.
        AddHandler Load, Sub() RefreshSummary()
        AddHandler SizeChanged, Sub()
                                    ' Example: a ClientSize width of 1000 minus Padding.Horizontal
                                    ' 44 minus 24 gives 932 for the policy text and 896 for the
                                    ' guide flow. The floors of 240 and 200 stop the wrap width
                                    ' collapsing on very narrow windows.
                                    Dim contentWidth = Math.Max(240, ClientSize.Width - Padding.Horizontal - 24)
                                    policy.MaximumSize = New Size(contentWidth, 0)
                                    guideFlow.MaximumSize = New Size(Math.Max(200, contentWidth - 36), 0)
                                End Sub
    End Sub

    ''' <summary>
    ''' Builds a three-row card: an auto-sized header, a middle row that takes all remaining height,
    ''' and an auto-sized footer. It returns the layout so callers can put their body at (0,1) and
    ''' an optional note at (0,2).
    ''' </summary>
    Private Function CardLayout(card As SurfacePanel, caption As String, glyph As UiGlyph, link As String, destination As String) As TableLayoutPanel
        Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Margin = New Padding(0), .BackColor = Color.White} : layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) : layout.RowStyles.Add(New RowStyle(SizeType.AutoSize)) : layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) : layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' The DirectCast relies on UiTheme.Button returning a SoftButton; any other type would
        ' raise InvalidCastException here.
        Dim header = UiTheme.Actions() : Dim title = UiTheme.Button(caption, False) : UiTheme.SetGlyph(title, glyph) : DirectCast(title, SoftButton).ShowOutline = False : title.Padding = New Padding(0, 4, 2, 8) : title.Margin = New Padding(0, 0, 0, 6) : title.Font = New Font(Font.FontFamily, 11, FontStyle.Bold)
        ' With no destination the header is not focusable and shows the normal cursor. The link
        ' text is used only as the accessible description of a clickable header.
        If destination = "" Then
            title.TabStop = False : title.Cursor = Cursors.Default
        Else
            AddHandler title.Click, Sub() GoToPage(destination)
            title.AccessibleDescription = link
        End If
        header.Controls.Add(title) : layout.Controls.Add(header, 0, 0) : card.Controls.Add(layout) : Return layout
    End Function
    Private Sub AddMetric(panel As Control, caption As String, detail As String, destination As String, glyph As UiGlyph, colorValue As Color)
        ' TabIndex is taken before the tile is added to _metrics, so the six tiles get tab order 0
        ' to 5 in creation order.
        Dim tile As New DashboardTile() With {.Text = caption, .Caption = detail, .Glyph = glyph, .AccentColor = colorValue, .AccessibleName = caption, .TabIndex = _metrics.Count}
        AddHandler tile.Click, Sub() GoToPage(destination)
        _metrics.Add(tile) : panel.Controls.Add(tile)
    End Sub
    Private Sub AddAction(panel As Control, caption As String, detail As String, glyph As UiGlyph, colorValue As Color, action As Func(Of Boolean))
        Dim tile As New DashboardTile() With {.Text = caption, .Caption = detail, .IsMetric = False, .Glyph = glyph, .AccentColor = colorValue, .AccessibleName = caption, .AccessibleDescription = detail}
        ' The editor call is wrapped so that any exception, from the editor or from starting the
        ' refresh, is shown through UiErrors.Show instead of escaping the click handler.
        AddHandler tile.Click, Sub()
                                   Try
                                       If action() Then RefreshSummary()
                                   Catch ex As Exception
                                       UiErrors.Show(Me, ex)
                                   End Try
                               End Sub
        panel.Controls.Add(tile)
    End Sub
    Private Sub AddGuide(panel As Control, scene As String, caption As String, detail As String, destination As String)
        ' The background tint depends on the scene: "camera" and "office" each have their own
        ' color, and every other scene, including "camp", falls through to the third one.
        Dim surface As New ScenePanel() With {.Scene = scene, .Padding = New Padding(16), .SurfaceColor = If(scene = "camera", Color.FromArgb(253, 247, 239), If(scene = "office", Color.FromArgb(237, 246, 255), Color.FromArgb(241, 247, 243)))}
        ' The first width comes from the surface's size before layout; the SizeChanged handler
        ' below recalculates it from ClientSize once the card is sized.
        Dim content = UiTheme.Stack(0) : content.Dock = DockStyle.Left : content.AutoSize = False : content.Width = LayoutMetrics.GuideTextWidth(surface.Width, surface.Height, surface.DeviceDpi)
        Dim titleLabel = UiTheme.WrappedLabel(caption, 9.5, True) : titleLabel.Dock = DockStyle.Top : titleLabel.Margin = New Padding(0, 0, 0, 6) : titleLabel.AccessibleDescription = caption
        ' VB string literals have no escape sequences, so the "\n" in the detail texts is a
        ' literal backslash and n, turned into real line breaks here.
        Dim detailLabel = UiTheme.WrappedLabel(detail.Replace("\n", Environment.NewLine), 8.5, False) : detailLabel.Dock = DockStyle.Top : detailLabel.Margin = New Padding(0, 0, 0, 6) : detailLabel.AccessibleDescription = detailLabel.Text : detailLabel.ForeColor = UiTheme.Muted
        Dim btn = UiTheme.Button("목록 열기", False) : btn.AutoSize = True : btn.MinimumSize = New Size(86, 30) : btn.Margin = New Padding(0) : btn.Padding = New Padding(8, 3, 8, 3) : btn.Font = New Font(Font.FontFamily, 8.5)
        AddHandler btn.Click, Sub() GoToPage(destination)
        content.Controls.Add(titleLabel) : content.Controls.Add(detailLabel) : content.Controls.Add(btn) : surface.Controls.Add(content)
        AddHandler surface.SizeChanged, Sub() content.Width = LayoutMetrics.GuideTextWidth(surface.ClientSize.Width, surface.ClientSize.Height, surface.DeviceDpi)
        panel.Controls.Add(surface)
    End Sub

    ''' <summary>
    ''' Removes and disposes the first child until none are left. Controls.Clear would only detach
    ''' the children, so each rebuilt row would otherwise keep its resources.
    ''' </summary>
    Private Shared Sub ClearChildren(parent As Control)
        While parent.Controls.Count > 0
            Dim child = parent.Controls(0) : parent.Controls.Remove(child) : child.Dispose()
        End While
    End Sub
    Private Sub AddAlert(caption As String, detail As String, colorValue As Color, destination As String)
        ' The tint blends the status color with white at 0.94, and the minimum height of 76 is
        ' scaled for the control's DPI.
        Dim alert As New SurfacePanel() With {.Dock = DockStyle.Top, .AutoSize = True, .MinimumSize = New Size(0, UiTheme.Scale(Me, 76)), .Padding = New Padding(10, 6, 10, 6), .Shadow = False, .CornerRadius = 11, .SurfaceColor = UiGeometry.Mix(colorValue, Color.White, 0.94F), .Margin = New Padding(0, 0, 0, 8)}
        Dim content = UiTheme.Stack(0) : Dim title = UiTheme.Button(caption, False) : title.AutoSize = True : DirectCast(title, SoftButton).WrapCaption = True : title.MinimumSize = Size.Empty : title.Dock = DockStyle.Top : title.Padding = New Padding(1, 2, 1, 2) : title.Margin = New Padding(0) : title.TextAlign = ContentAlignment.MiddleLeft : title.BackColor = alert.SurfaceColor : title.ForeColor = UiTheme.StatusInk(colorValue) : DirectCast(title, SoftButton).ShowOutline = False
        ' An empty destination makes the alert title inert: no click handler, no tab stop and the
        ' default cursor.
        If destination <> "" Then
            AddHandler title.Click, Sub() GoToPage(destination)
        Else
            title.TabStop = False : title.Cursor = Cursors.Default
        End If
        Dim detailLabel = UiTheme.WrappedLabel(detail, 8, False) : detailLabel.Dock = DockStyle.Top : detailLabel.ForeColor = UiTheme.Muted : content.Controls.Add(title) : content.Controls.Add(detailLabel) : alert.Controls.Add(content) : _alerts.Controls.Add(alert)
    End Sub
    ''' <summary>
    ''' Scrolls the page so the alert list is brought into view; it does not reload anything.
    ''' </summary>
    Public Sub ShowAlerts()
        ScrollControlIntoView(_alerts)
    End Sub
    ''' <summary>
    ''' Every navigation request funnels through here, so a page built without a callback stays
    ''' fully usable but never navigates.
    ''' </summary>
    Private Sub GoToPage(key As String)
        If _navigate IsNot Nothing Then
            _navigate(key)
        End If
    End Sub

    ''' <summary>
    ''' Carries the results of the background read back to the UI thread. In each Activity pair, Key
    ''' is the bold first line and Value is the muted detail line.
    ''' </summary>
    Private NotInheritable Class DashboardData
        Public Summary As DashboardSummary
        Public Activity As New List(Of KeyValuePair(Of String, String))
    End Class

    ''' <summary>
    ''' Async Sub gives callers nothing to await, so every failure must be handled inside. The Catch
    ''' below does that, and overlapping calls are settled by the generation check.
    ''' </summary>
    Public Async Sub RefreshSummary()
        If IsDisposed OrElse Disposing Then Return
        ' The generation is taken before the await, so any refresh started later makes this one's
        ' result stale.
        _loadVersion += 1 : Dim generation = _loadVersion : _feedback.Text = "현황을 확인하고 있습니다…"
        Try
            ' Keep the dashboard responsive by reading every data table on the
            ' thread pool, then updating the controls on the UI thread.
            Dim data = Await Task.Run(Function()
                                          ' Runs on the thread pool and touches no controls; it
                                          ' only reads _services and the _isAdministrator flag
                                          ' fixed at construction.
                                          Dim result As New DashboardData() With {.Summary = _services.Catalog.Dashboard()}
                                          ' The table is disposed at the end of the Using block,
                                          ' so only plain strings leave the background task. At
                                          ' most the first five rows, in the order the list
                                          ' returns them, become activity entries.
                                          Using activityRows = _services.Catalog.ReadList(If(_isAdministrator, CatalogList.Audit, CatalogList.Products), "", False)
                                              For Each trail In activityRows.Rows.Cast(Of DataRow)().Take(5)
                                                  If _isAdministrator Then
                                                      ' Audit row: the content column becomes the title,
                                                      ' and the processed time converted to local display
                                                      ' joined with the handler becomes the detail.
                                                      result.Activity.Add(New KeyValuePair(Of String, String)(Convert.ToString(trail("내용")), DbTime.ToLocalDisplay(Convert.ToString(trail("처리일시"))) & " · " & Convert.ToString(trail("담당자"))))
                                                  Else
                                                      result.Activity.Add(New KeyValuePair(Of String, String)(Convert.ToString(trail("상품명")), Convert.ToString(trail("상품번호")) & " · " & Convert.ToString(trail("재고방식"))))
                                                  End If
                                              Next
                                          End Using
                                          Return result
                                      End Function)
            ' The continuation comes back to the calling UI thread. A control disposed during the
            ' read, or a newer refresh already started, discards this result without touching any
            ' control.
            If IsDisposed OrElse Disposing OrElse generation <> _loadVersion Then Return

            Dim summary = data.Summary
            ' values(i) feeds _metrics(i), so this array's order must match the AddMetric calls in
            ' the constructor.
            Dim values As Long() = {summary.Customers, summary.Products, summary.Assets, summary.AvailableAssets, summary.ServiceAssets, summary.QuantityStock}
            For index = 0 To _metrics.Count - 1
                ' "N0" groups digits with no decimals, for example 12345 shows as "12,345" under a
                ' culture that groups with commas. Invalidate forces the tile to repaint with the
                ' new value.
                _metrics(index).MetricValue = values(index).ToString("N0") : _metrics(index).AccessibleDescription = _metrics(index).Text & " " & values(index).ToString("N0") & " · " & _metrics(index).Caption : _metrics(index).Invalidate()
            Next

            _overview.SetSummary(summary)
            ' Selection guidance watches the business-inventory roots, not always
            ' small historical audit rows.
            _guide.Visible = summary.Customers = 0 OrElse summary.Products = 0 OrElse (summary.Assets = 0 AndAlso summary.QuantityStock = 0)
            ClearChildren(_activity)
            If data.Activity.Count = 0 Then
                ' The empty message wraps to the stack's width less 10, but never narrower than
                ' 180, so it still wraps when the stack has not been laid out yet.
                Dim emptyLabel = UiTheme.Label("아직 기록이 없어요." & Environment.NewLine & "고객이나 상품을 등록하면 이곳에 표시됩니다.", 10, False) : emptyLabel.ForeColor = UiTheme.Muted : emptyLabel.MaximumSize = New Size(Math.Max(180, _activity.Width - 10), 0) : _activity.Controls.Add(emptyLabel)
            Else
                For Each trail In data.Activity
                    Dim row = UiTheme.Stack(0) : row.Margin = New Padding(0, 0, 0, 10) : Dim title = UiTheme.WrappedLabel("•  " & trail.Key, 9.5, False) : title.Dock = DockStyle.Top : Dim detail = UiTheme.WrappedLabel(trail.Value, 8, False) : detail.Dock = DockStyle.Top : detail.ForeColor = UiTheme.Muted : row.Controls.Add(title) : row.Controls.Add(detail) : _activity.Controls.Add(row)
                Next
            End If

            ' Exactly three alerts are rebuilt each time. The storage alert links to "settings"
            ' only for administrators and is inert for everyone else.
            ClearChildren(_alerts)
            AddAlert(If(summary.ServiceAssets > 0, "점검·세척·수리 " & summary.ServiceAssets.ToString("N0") & "개", "점검 대기 자산이 없습니다"), "자산 상태와 보관 위치를 확인하세요.", UiTheme.Orange, "assets")
            AddAlert(If(summary.Products = 0, "첫 상품을 등록해 보세요", "상품 " & summary.Products.ToString("N0") & "종 관리 중"), "모델·종류마다 기본 요금을 지정할 수 있어요.", UiTheme.Accent, "products")
            AddAlert("고객·상품 자료는 이 PC에 저장", If(_isAdministrator, "정기적으로 백업을 만들어 두세요.", "백업은 매장 관리자에게 요청하세요."), UiTheme.Green, If(_isAdministrator, "settings", ""))
            ' The status line is stamped with the local time of this successful refresh.
            _feedback.ForeColor = UiTheme.Muted : _feedback.Text = DateTime.Now.ToString("HH:mm:ss") & " 기준 · 카드를 누르면 해당 목록으로 이동합니다."
        Catch ex As Exception
            ' Stale or disposed failures are ignored just like stale successes. Tile values are
            ' written only on the success path, so after a failed refresh they still show the last
            ' successful load, which the red message states.
            If IsDisposed OrElse Disposing OrElse generation <> _loadVersion Then Return
            _feedback.ForeColor = UiTheme.Danger : _feedback.Text = "현황 갱신 실패 · 표시 중인 값은 이전 조회 결과입니다. " & UiErrors.Message(ex)
        End Try
    End Sub

End Class
End Namespace
