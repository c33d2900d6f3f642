' Builds the application's main window: a sidebar of navigation buttons, a header with global
' search and account actions, a content panel that hosts one page at a time, and a footer showing
' server and session status with a clock. Every page switch goes through Navigate, which builds
' each page once through CreatePage, caches it in _pages by key, shows only that page, refreshes
' it on later visits and highlights the matching sidebar button. UpdateHeaderLayout reflows the
' header and footer whenever their size or the DPI changes. Closing may run an exit backup unless
' a restore is queued, and WantsLogout and HasQueuedRestore record why the window closed.
Imports RentalManager.Core
Imports RentalManager.App.Controls
Imports RentalManager.App.UI

Namespace Forms
Public NotInheritable Class MainForm
    Inherits Form

    ''' <summary>
    ''' Shared with the Editors instance and passed into most pages, so every page works against the
    ''' same session, catalog and server state.
    ''' </summary>
    Private ReadOnly _services As AppServices
    Private ReadOnly _editors As Editors
    ''' <summary>
    ''' Maps each page key to its sidebar button so Navigate can mark the selected one; Add throws
    ''' if the same key is registered twice.
    ''' </summary>
    Private ReadOnly _navigation As New Dictionary(Of String, NavigationButton)(StringComparer.Ordinal)
    ''' <summary>
    ''' Cache of pages already built, keyed like _navigation; a page is created on first visit and
    ''' then kept hidden, never rebuilt.
    ''' </summary>
    Private ReadOnly _pages As New Dictionary(Of String, Control)(StringComparer.Ordinal)
    ''' <summary>
    ''' Re-entry guard, because ResumeLayout inside UpdateHeaderLayout can raise the SizeChanged
    ''' events that call it again.
    ''' </summary>
    Private _updatingHeader As Boolean
    ''' <summary>
    ''' True while the exit backup runs, so a second close request in that time is cancelled instead
    ''' of starting another backup.
    ''' </summary>
    Private _closingPreparation As Boolean
    ''' <summary>
    ''' Set only after the exit backup succeeds or is not configured, so later closing passes skip
    ''' the backup; a failed backup leaves it False and the next close tries again.
    ''' </summary>
    Private _backedUp As Boolean
    ''' <summary>
    ''' Set by the logout menu item before Close; cleared again if the user cancels the close after
    ''' a failed backup.
    ''' </summary>
    Public Property WantsLogout As Boolean
    ''' <summary>
    ''' Set when the settings page queues a restore; OnFormClosing then skips the exit backup
    ''' entirely.
    ''' </summary>
    Public Property HasQueuedRestore As Boolean

    ''' <summary>
    ''' The outer frame has two columns and three rows: the sidebar spans all three rows of column
    ''' 0, while column 1 holds header, content and footer in rows 0, 1 and 2.
    ''' </summary>
    Public Sub New(services As AppServices)
        _services = services : _editors = New Editors(services)
        UiTheme.Apply(Me) : DoubleBuffered = True : Text = "통합 렌탈 관리 PRO v0.4.2" : ClientSize = New Size(1400, 920) : MinimumSize = New Size(900, 600) : WindowState = FormWindowState.Maximized
        Dim frame As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 3, .Margin = New Padding(0)}
        With frame.ColumnStyles
            .Add(New ColumnStyle(SizeType.Absolute, 214.0F))
            .Add(New ColumnStyle(SizeType.Percent, 100.0F))
        End With
        With frame.RowStyles
            .Add(New RowStyle(SizeType.AutoSize))
            .Add(New RowStyle(SizeType.Percent, 100.0F))
            .Add(New RowStyle(SizeType.AutoSize))
        End With
        Dim sidebar As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .BackColor = Color.White, .Margin = New Padding(0)}
        With sidebar.ColumnStyles : .Add(New ColumnStyle(SizeType.Percent, 100.0F)) : End With
        With sidebar.RowStyles
            .Add(New RowStyle(SizeType.Absolute, 92.0F))
            .Add(New RowStyle(SizeType.Percent, 100.0F))
            .Add(New RowStyle(SizeType.Absolute, 86.0F))
        End With
        Dim brand As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(18, 18, 8, 10), .Margin = New Padding(0)}
        With brand.ColumnStyles
            .Add(New ColumnStyle(SizeType.Absolute, 44.0F))
            .Add(New ColumnStyle(SizeType.Percent, 100.0F))
        End With
        Dim logo = AppBrand.CreateLogo(36) : logo.Margin = New Padding(0, 5, 8, 0) : brand.Controls.Add(logo, 0, 0)
        Dim brandText = UiTheme.Stack(0) : brandText.Controls.Add(UiTheme.Label("RENTAL PRO", 13.0F, True))
        Dim tagline = UiTheme.Label("통합 렌탈 관리", 8.5F, False) : tagline.ForeColor = UiTheme.Muted
        brandText.Controls.Add(tagline) : brand.Controls.Add(brandText, 1, 0) : sidebar.Controls.Add(brand, 0, 0)
        Dim navHost As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Color.White, .Margin = New Padding(0)}
        Dim nav = UiTheme.Stack(0) : nav.Padding = New Padding(12, 0, 12, 8)
        AddNavigation(nav, "dashboard", "대시보드", UiGlyph.Home)
        AddNavGroup(nav, "자주 하는 업무")
        AddNavigation(nav, "customers", "고객 관리", UiGlyph.People)
        AddNavigation(nav, "products", "상품 관리", UiGlyph.Box)
        AddNavigation(nav, "assets", "실물 자산", UiGlyph.Camera)
        AddNavigation(nav, "stocks", "수량 재고", UiGlyph.Layers)
        AddNavGroup(nav, "렌탈 업무")
        AddNavigation(nav, "reservations", "예약 관리", UiGlyph.Calendar)
        AddNavigation(nav, "contracts", "계약 관리", UiGlyph.Document)
        AddNavigation(nav, "dispatch", "출고 관리", UiGlyph.Truck)
        AddNavigation(nav, "returns", "반납 관리", UiGlyph.Box)
        AddNavigation(nav, "payments", "결제 · 미수금", UiGlyph.Wallet)
        AddNavigation(nav, "billing", "월 청구", UiGlyph.Calendar)
        AddNavGroup(nav, "매장 운영")
        AddNavigation(nav, "categories", "상품 분류", UiGlyph.Folder)
        AddNavigation(nav, "policies", "렌탈정책", UiGlyph.Document)
        ' Staff accounts get no buttons for these keys; CreatePage additionally requires an
        ' administrator for "users" and "settings".
        If services.Session.IsAdministrator Then
            AddNavigation(nav, "users", "직원 계정", UiGlyph.People)
            AddNavigation(nav, "audit", "작업 이력", UiGlyph.Clock)
            AddNavigation(nav, "settings", "설정 · 백업", UiGlyph.Settings)
        End If
        navHost.Controls.Add(nav) : sidebar.Controls.Add(navHost, 0, 1)
        Dim dbPanel As New SurfacePanel With {.Dock = DockStyle.Fill, .Shadow = False, .CornerRadius = 12, .SurfaceColor = UiTheme.Canvas, .Margin = New Padding(12, 8, 12, 12), .Padding = New Padding(12, 9, 12, 8)}
        Dim dbText = UiTheme.Stack(0)
        Dim dbTitle = UiTheme.Label("매장 자료는 이 PC에", 9.0F, True) : dbTitle.AutoSize = False : dbTitle.AutoEllipsis = True : dbTitle.Dock = DockStyle.Top : dbTitle.Height = Math.Max(UiTheme.Scale(Me, 21), dbTitle.Font.Height + UiTheme.Scale(Me, 8)) : dbText.Controls.Add(dbTitle)
        Dim dbDetail = UiTheme.Label("로컬 SQLite · 프로그램 33", 8.0F, False) : dbDetail.ForeColor = UiTheme.Muted : dbText.Controls.Add(dbDetail)
        dbPanel.Controls.Add(dbText) : sidebar.Controls.Add(dbPanel, 0, 2)
        frame.Controls.Add(sidebar, 0, 0) : frame.SetRowSpan(sidebar, 3)

        Dim header As New TableLayoutPanel With {.Dock = DockStyle.Fill, .AutoSize = True, .ColumnCount = 2, .RowCount = 1, .BackColor = Color.White, .Padding = New Padding(22, 13, 18, 13), .Margin = New Padding(1, 0, 0, 0)}
        ' Two rows although only row 0 is filled here: UpdateHeaderLayout moves the action buttons
        ' into row 1 when the header becomes too narrow.
        _headerLayout = header : _headerLayout.Name = "ApplicationHeader" : _headerLayout.RowCount = 2
        _headerLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        _headerLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        _headerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        _headerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Dim searchSurface As New InputSurface With {.Dock = DockStyle.Fill, .Height = 44, .Margin = New Padding(0, 3, 16, 3), .SurfaceColor = Color.FromArgb(249, 251, 255), .Padding = New Padding(13, 10, 8, 8)}
        _headerSearch = searchSurface : _headerSearch.Name = "HeaderSearch"
        _search = New CueTextBox With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.None, .MaxLength = 100, .Cue = "고객 · 상품 · 자산 검색  (Ctrl+K)", .BackColor = searchSurface.SurfaceColor, .AccessibleName = "통합 검색어"}
        Dim searchButton = UiTheme.Button("검색", False) : searchButton.AutoSize = True : searchButton.MinimumSize = New Size(UiTheme.Scale(Me, 84), UiTheme.Scale(Me, 32)) : searchButton.Dock = DockStyle.Right : searchButton.Padding = New Padding(5, 0, 3, 0) : searchButton.Margin = New Padding(0) : searchButton.BackColor = searchSurface.SurfaceColor : DirectCast(searchButton, SoftButton).ShowOutline = False : UiTheme.SetGlyph(searchButton, UiGlyph.Search)
        AddHandler searchButton.Click, Sub() SearchNow()
        ' SuppressKeyPress keeps Enter from reaching the text box as a key press, so only the
        ' search runs.
        AddHandler _search.KeyDown, Sub(sender, e)
                                        If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : SearchNow()
                                    End Sub
        searchSurface.SetContent(_search, searchButton) : header.Controls.Add(searchSurface, 0, 0)
        Dim headerActions = UiTheme.Actions() : _headerActions = headerActions : _headerActions.Name = "HeaderActions" : _headerActions.WrapContents = False : _headerActions.Padding = New Padding(0)
        Dim bell = UiTheme.Button("알림", False) : bell.MinimumSize = New Size(75, 42) : UiTheme.SetGlyph(bell, UiGlyph.Bell) : DirectCast(bell, SoftButton).ShowOutline = False
        ' Navigate catches its own errors, so the dashboard may not exist afterwards; the
        ' ContainsKey check keeps ShowAlerts from failing on a missing page.
        AddHandler bell.Click, Sub()
                                   Navigate("dashboard")
                                   If _pages.ContainsKey("dashboard") Then DirectCast(_pages("dashboard"), DashboardPage).ShowAlerts()
                               End Sub
        Dim help = UiTheme.Button("도움말", False) : help.MinimumSize = New Size(86, 42) : UiTheme.SetGlyph(help, UiGlyph.Help) : DirectCast(help, SoftButton).ShowOutline = False : AddHandler help.Click, Sub() Navigate("help")
        Dim feedback = UiTheme.Button("개선 요청", False) : feedback.AccessibleName = "개선 요청" : feedback.MinimumSize = New Size(102, 42) : DirectCast(feedback, SoftButton).ShowOutline = False
        AddHandler feedback.Click, Sub()
                                       ' The dialog gets delegates for submitting and for recent
                                       ' diagnostics rather than the services themselves; Using
                                       ' disposes it whatever the result.
                                       Using dialog As New FeedbackForm(AddressOf _services.ServerAuth.SubmitFeedbackAsync, AddressOf _services.Logger.RecentDiagnostics)
                                           If dialog.ShowDialog(Me) = DialogResult.OK Then MessageBox.Show(Me, $"개선 요청이 접수되었습니다. 접수번호: {dialog.ReceiptId}", "개선 요청", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                       End Using
                                   End Sub
        Dim account = UiTheme.Button("내 계정  ▾", False) : account.AutoSize = True : account.MinimumSize = New Size(UiTheme.Scale(Me, 132), UiTheme.Scale(Me, 42)) : UiTheme.SetGlyph(account, UiGlyph.People) : account.AccessibleName = "내 계정 메뉴" : account.AccessibleDescription = services.Session.CurrentUser.UserName : account.UseMnemonic = False
        Dim accountMenu As New ContextMenuStrip : accountMenu.Font = Font : accountMenu.ShowImageMargin = False : _accountMenu = accountMenu
        _accountMenu.Items.Add(New ToolStripMenuItem($"{services.Session.CurrentUser.UserName} · {If(services.Session.IsAdministrator, "매장 관리자", "매장 직원")}") With {.Enabled = False})
        _accountMenu.Items.Add(New ToolStripSeparator())
        Dim changePassword As New ToolStripMenuItem("매장 비밀번호 변경")
        AddHandler changePassword.Click, Sub()
                                             Try : _editors.ChangePassword(Me) : Catch ex As Exception : UiErrors.Show(Me, ex) : End Try
                                         End Sub
        Dim logout As New ToolStripMenuItem("로그아웃")
        ' Only sets the flag and closes; OnFormClosing still decides about the exit backup and may
        ' cancel the close.
        AddHandler logout.Click, Sub()
                                     WantsLogout = True
                                     Close()
                                 End Sub
        _accountMenu.Items.AddRange({changePassword, logout})
        ' Opens the account menu directly below the button by offsetting it by the button's
        ' height.
        AddHandler account.Click, Sub() accountMenu.Show(account, New Point(0, account.Height))
        headerActions.Controls.AddRange({bell, help, feedback, account}) : header.Controls.Add(headerActions, 1, 0)
        frame.Controls.Add(header, 1, 0)
        _content = New Panel With {.Dock = DockStyle.Fill, .Margin = New Padding(0), .Name = "MainContent"}
        frame.Controls.Add(_content, 1, 1)

        Dim footer As New TableLayoutPanel With {.Dock = DockStyle.Fill, .AutoSize = True, .ColumnCount = 4, .BackColor = Color.White, .Padding = New Padding(16, 4, 14, 4), .Margin = New Padding(1, 0, 0, 0)}
        _footerLayout = footer
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 190.0F))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        _serverStatus = UiTheme.Label("", 8.5F, False) : _serverStatus.AutoSize = False : _serverStatus.AutoEllipsis = True : _serverStatus.Dock = DockStyle.Fill : _serverStatus.Height = Math.Max(UiTheme.Scale(Me, 28), _serverStatus.Font.Height + UiTheme.Scale(Me, 12)) : _serverStatus.TextAlign = ContentAlignment.MiddleLeft : _serverStatus.Margin = New Padding(0, 9, 12, 4)
        _reconnectButton = UiTheme.Button("다시 연결", False) : _reconnectButton.MinimumSize = New Size(90, 30) : _reconnectButton.Padding = New Padding(8, 3, 8, 3) : _reconnectButton.Font = New Font(Font.FontFamily, 8.5F)
        ' Reauthenticate is a shared delegate that may be unset; the footer is refreshed only when
        ' it reports success, and any exception is shown instead of escaping the click.
        AddHandler _reconnectButton.Click, Sub()
                                               Try
                                                   If UiErrors.Reauthenticate IsNot Nothing AndAlso UiErrors.Reauthenticate.Invoke(Me) Then UpdateServerStatus()
                                               Catch ex As Exception
                                                   UiErrors.Show(Me, ex)
                                               End Try
                                           End Sub
        _status = UiTheme.Label("", 8.0F, False) : _status.AutoSize = False : _status.AutoEllipsis = True : _status.Dock = DockStyle.Fill : _status.Height = Math.Max(UiTheme.Scale(Me, 28), _status.Font.Height + UiTheme.Scale(Me, 12)) : _status.TextAlign = ContentAlignment.MiddleLeft : _status.Margin = New Padding(8, 4, 10, 2)
        _timeLabel = UiTheme.Label("", 8.0F, False) : _timeLabel.ForeColor = UiTheme.Muted : _timeLabel.Margin = New Padding(0, 10, 0, 2)
        footer.Controls.Add(_serverStatus, 0, 0) : footer.Controls.Add(_reconnectButton, 1, 0) : footer.Controls.Add(_status, 2, 0) : footer.Controls.Add(_timeLabel, 3, 0) : frame.Controls.Add(footer, 1, 2) : Controls.Add(frame)
        ' The clock label shows minutes only, so the text is also set once here to avoid an empty
        ' label before the first tick.
        AddHandler _clock.Tick, Sub() _timeLabel.Text = DateTime.Now.ToString("yyyy-MM-dd  HH:mm")
        _timeLabel.Text = DateTime.Now.ToString("yyyy-MM-dd  HH:mm") : _clock.Start()
        ' Header, footer and DPI changes all funnel into the same reflow; the guard inside stops
        ' the loop these handlers could otherwise form.
        AddHandler header.SizeChanged, Sub() UpdateHeaderLayout()
        AddHandler footer.SizeChanged, Sub() UpdateHeaderLayout()
        AddHandler DpiChanged, Sub() UpdateHeaderLayout()
        ' The first layout pass and the dashboard are deferred until the form is shown, so
        ' measurements use the real window size.
        AddHandler Shown, Sub()
                              UpdateHeaderLayout()
                              Navigate("dashboard")
                          End Sub
        ' Subscribing ties this form to the longer-lived server auth object; the FormClosed
        ' handler removes the subscription so a closed form is no longer called.
        AddHandler _services.ServerAuth.StateChanged, AddressOf ServerStateChanged
        AddHandler FormClosed, Sub() RemoveHandler _services.ServerAuth.StateChanged, AddressOf ServerStateChanged
        UpdateServerStatus()
    End Sub

    ''' <summary>
    ''' Chooses between a wide header, with search and actions side by side, and a compact one, with
    ''' actions on a second row. The needed width is the larger of the summed visible action widths
    ''' and the panel's own preferred width, plus a scaled 320 for the search box, the header
    ''' padding and the search margins. Example at 96 DPI: actions 420 + 320 + padding 40 + margins
    ''' 16 = 796, so a header 780 wide goes compact.
    ''' </summary>
    Private Sub UpdateHeaderLayout()
        If _updatingHeader OrElse _headerLayout Is Nothing OrElse _footerLayout Is Nothing OrElse _timeLabel Is Nothing Then Return
        _updatingHeader = True : _headerLayout.SuspendLayout() : _footerLayout.SuspendLayout()
        Try
            ' Preferred size of the whole action panel, used as a lower bound next to the
            ' per-button sum below.
            Dim actionSize = _headerActions.GetPreferredSize(Size.Empty)
            Dim actionsWidth = _headerActions.Padding.Horizontal
            For Each item As Control In _headerActions.Controls
                If item.Visible Then actionsWidth += item.GetPreferredSize(Size.Empty).Width + item.Margin.Horizontal
            Next
            Dim reservedWidth = Math.Max(actionsWidth, actionSize.Width) + UiTheme.Scale(Me, 320)
            Dim combinedWidth = reservedWidth + _headerLayout.Padding.Horizontal + _headerSearch.Margin.Horizontal
            Dim compact = _headerLayout.ClientSize.Width < combinedWidth
            ' The action span is reset to 1 first, so moving the actions back to column 1 never
            ' leaves a two-column span starting at the last column.
            _headerLayout.SetColumnSpan(_headerActions, 1) : _headerLayout.SetColumnSpan(_headerSearch, If(compact, 2, 1))
            _headerLayout.SetCellPosition(_headerActions, New TableLayoutPanelCellPosition(If(compact, 0, 1), If(compact, 1, 0)))
            _headerLayout.SetColumnSpan(_headerActions, If(compact, 2, 1))
            ' In compact mode column 1 is collapsed to zero width, so the search box, now spanning
            ' both columns, takes the full row.
            _headerLayout.ColumnStyles(1).SizeType = If(compact, SizeType.Absolute, SizeType.AutoSize)
            If compact Then _headerLayout.ColumnStyles(1).Width = 0.0F
            _headerActions.WrapContents = compact
            ' Footer thresholds, both DPI-scaled: below 560 the status text hides and the server
            ' status column takes all the width; the clock shows only from 820. At 700, status
            ' stays visible and the clock hides.
            Dim narrow = _footerLayout.ClientSize.Width < UiTheme.Scale(Me, 560)
            _timeLabel.Visible = _footerLayout.ClientSize.Width >= UiTheme.Scale(Me, 820) : _status.Visible = Not narrow
            _footerLayout.ColumnStyles(0).SizeType = If(narrow, SizeType.Percent, SizeType.Absolute)
            _footerLayout.ColumnStyles(0).Width = If(narrow, 100.0F, UiTheme.Scale(Me, 190))
        Finally
            ' Both panels resume even if a step above threw, and the guard is released last so
            ' nested SizeChanged calls raised during ResumeLayout are ignored.
            _headerLayout.ResumeLayout(True) : _footerLayout.ResumeLayout(True) : _updatingHeader = False
        End Try
    End Sub

    Private Sub AddNavigation(panel As TableLayoutPanel, key As String, caption As String, glyph As UiGlyph)
        ' TabIndex follows registration order, so keyboard tabbing matches the order buttons
        ' appear in the sidebar.
        Dim button As New NavigationButton With {.Text = caption, .Glyph = glyph, .Dock = DockStyle.Fill, .AccessibleName = caption, .TabIndex = _navigation.Count}
        AddHandler button.Click, Sub() Navigate(key)
        panel.Controls.Add(button) : _navigation.Add(key, button)
    End Sub

    Private Shared Sub AddUnavailable(panel As TableLayoutPanel, caption As String, glyph As UiGlyph)
        Dim button As New NavigationButton With {.Text = caption, .Glyph = glyph, .Dock = DockStyle.Fill, .Enabled = False, .TabStop = False, .AccessibleDescription = "현재 버전에서 제공하지 않는 기능입니다."}
        button.MinimumSize = New Size(140, 36) : button.Height = 36 : button.Font = New Font("맑은 고딕", 9.0F) : panel.Controls.Add(button)
    End Sub

    ''' <summary>
    ''' Group headings are plain labels, not registered in _navigation, so they never take part in
    ''' selection.
    ''' </summary>
    Private Shared Sub AddNavGroup(panel As TableLayoutPanel, caption As String)
        Dim label = UiTheme.Label(caption, 8.0F, True) : label.ForeColor = UiTheme.Muted : label.Margin = New Padding(13, 18, 0, 5) : panel.Controls.Add(label)
    End Sub

    ''' <summary>
    ''' The event can arrive while the form is being torn down; updating disposed labels then is
    ''' skipped.
    ''' </summary>
    Private Sub ServerStateChanged(sender As Object, e As EventArgs)
        If Not IsDisposed AndAlso Not Disposing Then UpdateServerStatus()
    End Sub

    ''' <summary>
    ''' Colour rule: danger when the gate denies access, green only when the status text is exactly
    ''' the connected message, orange otherwise. The reconnect button appears only while access is
    ''' denied.
    ''' </summary>
    Private Sub UpdateServerStatus()
        _serverStatus.Text = "● " & _services.ServerAuth.StatusText
        _serverStatus.ForeColor = UiTheme.StatusInk(If(Not _services.ServerAuth.Gate.IsAllowed, UiTheme.Danger, If(_services.ServerAuth.StatusText = "서버 연결됨", UiTheme.Green, UiTheme.Orange)))
        _serverStatus.AccessibleDescription = _services.ServerAuth.StatusText
        _reconnectButton.Visible = Not _services.ServerAuth.Gate.IsAllowed
        Dim session = _services.ServerAuth.CurrentSession : _status.Text = "로컬 DB  ·  v0.4.2  ·  Program ID : 33"
        ' The login id is appended only when a server session exists, and the expiry part only
        ' when its text is not empty.
        If session IsNot Nothing Then _status.Text &= "  ·  " & session.LoginId & If(_services.ServerAuth.ExpiryText = "", "", "  ·  이용 종료 " & _services.ServerAuth.ExpiryText)
        _status.AccessibleDescription = _status.Text
    End Sub

    ''' <summary>
    ''' Any exception, from the user check, page creation or a refresh, is shown to the user and
    ''' leaves the previous page state in place; a key with no sidebar button, such as "search" or
    ''' "help", deselects every button.
    ''' </summary>
    Private Sub Navigate(key As String)
        Try
            _services.Session.RequireUser()
            ' A page is cached only after CreatePage returns, so a key that throws, such as an
            ' admin page for staff, is never stored.
            Dim existing = _pages.ContainsKey(key) : Dim page = If(existing, _pages(key), CreatePage(key))
            If Not existing Then _pages.Add(key, page) : _content.Controls.Add(page)
            For Each item In _pages.Values : item.Visible = ReferenceEquals(item, page) : Next
            page.BringToFront() : page.Select()
            ' Only revisited pages are refreshed here; management pages reload with an empty
            ' keyword.
            If existing Then
                If TypeOf page Is ManagementPage Then DirectCast(page, ManagementPage).RefreshData("")
                If TypeOf page Is RentalPage Then DirectCast(page, RentalPage).RefreshData()
                If TypeOf page Is DashboardPage Then DirectCast(page, DashboardPage).RefreshSummary()
            End If
            For Each item In _navigation
                item.Value.IsSelected = (item.Key = key)
            Next
        Catch ex As Exception
            UiErrors.Show(Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Blank input just returns focus to the box. The results page is shown even when the server
    ''' gate denies access, but the search itself runs only when the gate allows it; the text is
    ''' passed untrimmed.
    ''' </summary>
    Private Sub SearchNow()
        If String.IsNullOrWhiteSpace(_search.Text) Then _search.Focus() : Return
        Navigate("search")
        If _pages.ContainsKey("search") AndAlso _services.ServerAuth.Gate.IsAllowed Then
            DirectCast(_pages("search"), SearchResultsPage).Search(_search.Text)
        End If
    End Sub

    ''' <summary>
    ''' Handled at form level so Ctrl+K reaches the search box whichever control has focus;
    ''' returning True consumes the key.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData = (Keys.Control Or Keys.K) Then
            _search.Focus() : _search.SelectAll() : Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Wraps a catalog list in a ManagementPage whose reader captures kind. Registration is offered
    ''' only for customers and products, and archiving only for those two and only for
    ''' administrators; otherwise the archive delegate stays Nothing.
    ''' </summary>
    Private Function CatalogPage(kind As CatalogList, title As String, description As String, editor As Func(Of IWin32Window, Long, Boolean), Optional history As Func(Of Long, DataTable) = Nothing) As ManagementPage
        Dim archive As Action(Of Long, Long, Boolean) = Nothing
        Dim canRegister = kind = CatalogList.Customers OrElse kind = CatalogList.Products
        If canRegister AndAlso _services.Session.IsAdministrator Then
            archive = Sub(id, version, archived) _services.Catalog.SetArchived(kind, id, version, archived)
        End If
        Return New ManagementPage(title, description, Function(k, includeArchived) _services.Catalog.ReadList(kind, k, includeArchived), editor, archive, history, canRegister, RegistrationCaption(kind), "선택 항목 수정")
    End Function

    ''' <summary>
    ''' Button caption for the register action; kinds without a specific caption, such as stocks or
    ''' audit, fall back to the generic one.
    ''' </summary>
    Private Shared Function RegistrationCaption(kind As CatalogList) As String
        Select Case kind
            Case CatalogList.Customers : Return "고객 등록"
            Case CatalogList.Products : Return "상품 등록"
            Case CatalogList.Assets : Return "실물 자산 등록"
            Case CatalogList.Categories : Return "분류 추가"
            Case CatalogList.Policies : Return "정책 추가"
            Case Else : Return "신규 등록"
        End Select
    End Function

    Private Function CreatePage(key As String) As Control
        Select Case key
            ' All six rental keys share one page type, told apart by the key passed in.
            Case "reservations", "contracts", "dispatch", "returns", "payments", "billing" : Return New RentalPage(_services, key)
            Case "search" : Return New SearchResultsPage(_services, _editors)
            Case "help" : Return New HelpPage()
            Case "dashboard" : Return New DashboardPage(_services, _editors, AddressOf Navigate)
            Case "customers" : Return CatalogPage(CatalogList.Customers, "고객 관리", "고객명, 고객번호, 휴대전화로 검색합니다.", AddressOf _editors.Customer)
            Case "products" : Return CatalogPage(CatalogList.Products, "상품 관리", "상품명, 상품번호, 모델명으로 검색합니다. 상품과 실물 자산을 구분해 등록하세요.", AddressOf _editors.Product)
            Case "assets" : Return CatalogPage(CatalogList.Assets, "개별 자산 관리", "자산번호, 시리얼번호, 상품명으로 검색합니다. 상태를 바꾸면 이력이 기록됩니다.", AddressOf _editors.Asset, AddressOf _services.Catalog.ReadAssetHistory)
            ' The stock reader ignores includeArchived and always asks for non-archived rows.
            Case "stocks" : Return New ManagementPage("수량 재고 관리", "매장에 남아 있는 수량입니다. 대여 중 수량은 제외되며 예약 시 기간별 가용 수량을 확인합니다.", Function(keyword, includeArchived) _services.Catalog.ReadList(CatalogList.Stocks, keyword, False), AddressOf _editors.Stock, Nothing, AddressOf _services.Catalog.ReadStockHistory, False, "입고·차감", "선택 상품 입고·차감")
            Case "categories"
                ' Staff get a Nothing editor, so these pages are view-only for them.
                Dim editor As Func(Of IWin32Window, Long, Boolean) = Nothing
                If _services.Session.IsAdministrator Then editor = AddressOf _editors.Category
                Return CatalogPage(CatalogList.Categories, "카테고리", "상품 분류를 설정합니다. 직원은 조회만 가능합니다.", editor)
            Case "policies"
                Dim editor As Func(Of IWin32Window, Long, Boolean) = Nothing
                If _services.Session.IsAdministrator Then editor = AddressOf _editors.Policy
                Return CatalogPage(CatalogList.Policies, "렌탈정책", "기본 단위와 보증금·연체료 기준을 저장합니다. 계약 계산 기능은 다음 단계입니다.", editor)
            ' RequireAdministrator runs before the page is built, so a refused user gets the
            ' exception and nothing is cached.
            Case "users" : _services.Session.RequireAdministrator() : Return New ManagementPage("사용자 관리", "관리자와 직원 계정을 관리합니다. 비밀번호 재설정 시 잠금이 해제됩니다.", AddressOf ReadUsers, AddressOf _editors.User, Nothing, Nothing, False, "신규 등록", "선택 항목 수정")
            Case "audit" : Return CatalogPage(CatalogList.Audit, "작업 이력", "처리 내용, 대상 코드, 담당자 이름으로 검색합니다. 비밀번호는 기록하지 않습니다.", Nothing)
            Case "settings" : _services.Session.RequireAdministrator()
                Dim settingsPage As New SettingsPage(_services, _editors)
                ' Queuing a restore marks the flag first, so the close that follows skips the exit
                ' backup.
                AddHandler settingsPage.RestoreQueued, Sub(sender, e)
                                                           HasQueuedRestore = True : Close()
                                                       End Sub
                Return settingsPage
            ' Unknown keys throw; Navigate catches this and shows the error.
            Case Else : Throw New ArgumentOutOfRangeException(NameOf(key))
        End Select
    End Function

    ''' <summary>
    ''' Filters the user list in memory by case-insensitive substring match on id or name, stopping
    ''' after 500 rows. keyword must be non-null; an empty string keeps every row. includeArchived
    ''' is not used.
    ''' </summary>
    Private Function ReadUsers(keyword As String, includeArchived As Boolean) As DataTable
        Using source = _services.Users.ListUsers()
            ' Clone copies only the schema; ImportRow copies matching rows, so the result stays
            ' usable after the source table is disposed at the end of Using.
            Dim result = source.Clone()
            For Each row As DataRow In source.Rows
                If keyword.Length = 0 OrElse Convert.ToString(row("아이디")).IndexOf(keyword, StringComparison.OrdinalIgnoreCase) >= 0 OrElse Convert.ToString(row("이름")).IndexOf(keyword, StringComparison.OrdinalIgnoreCase) >= 0 Then result.ImportRow(row)
                If result.Rows.Count >= 500 Then Exit For
            Next
            Return result
        End Using
    End Function

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' The base call raises FormClosing to other handlers first, so a cancellation by them is
        ' respected below.
        MyBase.OnFormClosing(e)
        If e.Cancel OrElse HasQueuedRestore OrElse _backedUp Then Return
        ' A close requested while the backup dialog is still open is refused rather than run
        ' twice.
        If _closingPreparation Then e.Cancel = True : Return
        _closingPreparation = True
        Try
            If _services.Settings.BackupOnExit() Then
                Dim retentionDays = _services.Settings.BackupRetention()
                ' The backup runs on a thread-pool task behind a modal progress dialog; a failure
                ' it records is rethrown here so the catch below handles it.
                Using dialog As New ProgressDialog("매장 자료를 안전하게 보관 중", "종료 전 백업을 만들고 있습니다. 완료되면 자동으로 닫힙니다.", Function() Task.Run(Sub() _services.Backups.CreateBackup(True, retentionDays)))
                    dialog.ShowDialog(Me) : If dialog.Failure IsNot Nothing Then Throw dialog.Failure
                End Using
            End If
            _backedUp = True
        Catch ex As Exception
            Dim message = UiErrors.Message(ex) & Environment.NewLine & Environment.NewLine & "이번에는 백업 없이 종료할까요?"
            ' The default answer is No. Unless the user chooses Yes the close is cancelled and
            ' WantsLogout is cleared, so a later close is not read as a logout; on Yes the form
            ' closes without a backup.
            If MessageBox.Show(Me, message, "자동 백업을 완료하지 못했습니다", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then e.Cancel = True : WantsLogout = False
        Finally
            ' Reset in every case, so a cancelled close can be retried and will attempt the backup
            ' again.
            _closingPreparation = False
        End Try
    End Sub
End Class
End Namespace
