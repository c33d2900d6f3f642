' A page that runs one keyword search across the customer, product, asset and stock lists, merges
' the matches into one grid, and opens the matching editor for the chosen row. Search loads rows
' on a background task through LoadResults, then swaps the grid's DataTable on the UI thread and
' disposes the old one. A version counter drops results from a search that a newer search or
' Dispose has overtaken. The _loading flag keeps opening disabled while a search is running, and a
' change reported by an editor triggers the same search again.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms
Imports RentalManager.App.Forms
Imports RentalManager.App.UI
Imports RentalManager.Core

Namespace Controls
Public NotInheritable Class SearchResultsPage
    Inherits UserControl
    Private ReadOnly _services As AppServices
    Private ReadOnly _editors As Editors
    Private ReadOnly _grid As DataGridView
    Private ReadOnly _summary As Label
    Private ReadOnly _open As Button
    ''' <summary>
    ''' Incremented by every accepted search and by Dispose. A search applies its results only if
    ''' its captured value still matches, so search A (version 1) finishing after search B (version
    ''' 2) began is thrown away.
    ''' </summary>
    Private _queryVersion As Integer
    ''' <summary>
    ''' Set before the blank check in Search, so searching with a blank keyword clears it, and "다시
    ''' 검색" then does nothing.
    ''' </summary>
    Private _keyword As String = ""
    Private _loading As Boolean
    Public Sub New(services As AppServices, editors As Editors)
        _services = services : _editors = editors
        AutoScaleDimensions = New SizeF(96.0F, 96.0F) : AutoScaleMode = AutoScaleMode.Dpi : Dock = DockStyle.Fill : Padding = New Padding(24) : BackColor = UiTheme.Canvas
        Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Margin = New Padding(0)}
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.Controls.Add(UiTheme.Label("통합 검색", 21.0F, True), 0, 0)
        _summary = UiTheme.WrappedLabel("상단 검색창에서 고객·상품·자산을 한 번에 찾아보세요.", 10.0F, False) : _summary.ForeColor = UiTheme.Muted : _summary.Dock = DockStyle.Top : root.Controls.Add(_summary, 0, 1)
        Dim card As New SurfacePanel With {.Dock = DockStyle.Fill, .Padding = New Padding(14), .Margin = New Padding(0, 10, 0, 10)}
        _grid = UiTheme.Grid() : card.Controls.Add(_grid) : root.Controls.Add(card, 0, 2)
        Dim actions = UiTheme.Actions() : _open = UiTheme.Button("선택한 자료 열기", True) : _open.Enabled = False : UiTheme.SetGlyph(_open, UiGlyph.ArrowRight) : AddHandler _open.Click, AddressOf OpenSelected
        Dim again = UiTheme.Button("다시 검색", False) : AddHandler again.Click, Sub(sender, e) Search(_keyword)
        actions.Controls.Add(_open) : actions.Controls.Add(again) : root.Controls.Add(actions, 0, 3) : Controls.Add(root)
        ' Opening is possible only when no search is loading and a row is current.
        AddHandler _grid.SelectionChanged, Sub(sender, e) _open.Enabled = Not _loading AndAlso _grid.CurrentRow IsNot Nothing
        AddHandler _grid.CellDoubleClick, Sub(sender, e)
                                              ' A header double-click reports RowIndex -1 and is
                                              ' ignored.
                                              If e.RowIndex >= 0 Then _open.PerformClick()
                                          End Sub
        AddHandler _grid.KeyDown, Sub(sender, e)
                                      ' Suppressing the key press stops the grid's own Enter
                                      ' handling, which would move to the next row, so the current
                                      ' row is opened.
                                      If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : _open.PerformClick()
                                  End Sub
    End Sub
    ''' <summary>
    ''' Runs on a worker thread. Id and Kind hold the row key and the CatalogList value as an
    ''' integer so OpenSelected can cast it back. The five text columns are filled from each list's
    ''' own column names.
    ''' </summary>
    Private Function LoadResults(query As String) As DataTable
        Dim table As New DataTable()
        table.Columns.Add("Id", GetType(Long))
        table.Columns.Add("Kind", GetType(Integer))
        For Each name As String In New String() {"구분", "번호", "이름", "상세", "상태"}
            table.Columns.Add(name, GetType(String))
        Next
        Try
            For Each list In New CatalogList() {CatalogList.Customers, CatalogList.Products, CatalogList.Assets, CatalogList.Stocks}
                Using data = _services.Catalog.ReadList(list, query, False)
                    For Each row As DataRow In data.Rows
                        Dim kind As String, idColumn As String, nameColumn As String, detail As String
                        Select Case list
                            Case CatalogList.Customers
                                kind = "고객" : idColumn = "고객번호" : nameColumn = "고객명" : detail = Convert.ToString(row("휴대전화"))
                            Case CatalogList.Products
                                kind = "상품" : idColumn = "상품번호" : nameColumn = "상품명" : detail = Convert.ToString(row("재고방식"))
                            Case CatalogList.Assets
                                kind = "실물 자산" : idColumn = "자산번호" : nameColumn = "상품명" : detail = Convert.ToString(row("시리얼번호"))
                            ' This branch covers Stocks; for example, a held quantity of 1234
                            ' becomes "1,234개 보유".
                            Case Else
                                kind = "수량 재고" : idColumn = "상품번호" : nameColumn = "상품명" : detail = Convert.ToInt64(row("보유수량")).ToString("N0") & "개 보유"
                        End Select
                        table.Rows.Add(Convert.ToInt64(row("Id")), CInt(list), kind, Convert.ToString(row(idColumn)), Convert.ToString(row(nameColumn)), detail, Convert.ToString(row("상태")))
                    Next
                End Using
            Next
            Return table
        Catch
            ' The partly filled table is disposed before rethrowing, so Search receives the error
            ' and shows it in the summary.
            table.Dispose()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the hidden Id and Kind from the bound row, requires a signed-in user, and hands off to
    ''' the editor for that kind. The list is refreshed only when the editor returns True.
    ''' </summary>
    Private Sub OpenSelected(sender As Object, e As EventArgs)
        If _loading OrElse _grid.CurrentRow Is Nothing Then Return
        Dim row As DataRowView = TryCast(_grid.CurrentRow.DataBoundItem, DataRowView) : If row Is Nothing Then Return
        Try
            _services.Session.RequireUser()
            Dim id = Convert.ToInt64(row("Id"))
            Dim changed As Boolean
            Select Case CType(Convert.ToInt32(row("Kind")), CatalogList)
                Case CatalogList.Customers
                    changed = _editors.Customer(FindForm(), id)
                Case CatalogList.Products
                    changed = _editors.Product(FindForm(), id)
                Case CatalogList.Assets
                    changed = _editors.Asset(FindForm(), id)
                Case CatalogList.Stocks
                    changed = _editors.Stock(FindForm(), id)
                Case Else
                    Return
            End Select
            If changed Then Search(_keyword)
        Catch ex As Exception
            UiErrors.Show(Me, ex)
        End Try
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Bumping the version makes any search still awaiting its load see a mismatch and
            ' dispose its own results.
            _queryVersion += 1
            If _grid IsNot Nothing Then
                Dim table = TryCast(_grid.DataSource, DataTable)
                ' The grid is detached before its table is disposed, so it never stays bound to a
                ' disposed table.
                _grid.DataSource = Nothing : If table IsNot Nothing Then table.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' As an Async Sub it cannot be awaited, so every failure is caught here and shown in the
    ''' summary label.
    ''' </summary>
    Public Async Sub Search(keyword As String)
        If IsDisposed OrElse Disposing Then Return
        _keyword = If(keyword, "").Trim()
        If _keyword.Length = 0 Then Return
        _queryVersion += 1
        Dim query = _keyword, version = _queryVersion
        _loading = True : _open.Enabled = False : _summary.Text = "[" & query & "] 검색 중…" : _summary.ForeColor = UiTheme.Muted
        Dim results As DataTable = Nothing
        Try
            _services.Session.RequireUser()
            results = Await Task.Run(Function() LoadResults(query))
            ' Checked after the await, because the control may have been disposed or a newer
            ' search started while loading.
            If IsDisposed OrElse Disposing OrElse version <> _queryVersion Then results.Dispose() : Return
            _services.Session.RequireUser()
            Dim previousTable = TryCast(_grid.DataSource, DataTable)
            ' The new table is bound before the old one is disposed. Kind is hidden after binding
            ' because binding generates the columns.
            _grid.DataSource = results : _grid.Columns("Kind").Visible = False : If previousTable IsNot Nothing Then previousTable.Dispose()
            _summary.Text = "[" & query & "]  " & results.Rows.Count.ToString("N0") & "건" & If(results.Rows.Count = 0, " · 다른 이름이나 번호로 다시 검색해 보세요.", " · 고객·상품·자산·재고 종류별 최대 500건을 검색합니다.")
            ' Clearing the local hands ownership to the grid, so the Catch below cannot dispose a
            ' table that is now on screen.
            results = Nothing
        Catch ex As Exception
            If results IsNot Nothing Then results.Dispose()
            ' A failure from a stale search or a disposed control is dropped silently.
            If IsDisposed OrElse Disposing OrElse version <> _queryVersion Then Return
            _summary.ForeColor = UiTheme.Danger : _summary.Text = "검색을 완료하지 못했습니다. " & UiErrors.Message(ex)
        Finally
            ' Only the latest search resets _loading and re-enables opening. An overtaken search
            ' leaves the newer search's loading state alone.
            If Not IsDisposed AndAlso version = _queryVersion Then _loading = False : _open.Enabled = _grid.CurrentRow IsNot Nothing
        End Try
    End Sub
End Class
End Namespace
