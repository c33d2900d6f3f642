' Provides a shared colour palette and factory methods that build consistently styled WinForms
' forms, buttons, labels, panels and data grids. Scale converts 96-DPI logical sizes using each
' control's own DeviceDpi, and most size math here goes through it. Apply styles a form and, once
' the form is shown, pulls it back inside the screen's working area. Grid wires event handlers
' onto a read-only grid: they hide bookkeeping columns, format numeric and time columns, and draw
' status pills. ApplyGridMetrics re-derives the DPI-dependent sizes whenever the grid's handle,
' DPI or font changes.
Namespace UI
Public NotInheritable Class UiTheme
    Public Shared ReadOnly Navy As Color = Color.FromArgb(28, 53, 91)
    Public Shared ReadOnly Accent As Color = Color.FromArgb(38, 111, 238)
    Public Shared ReadOnly Canvas As Color = Color.FromArgb(244, 247, 252)
    Public Shared ReadOnly Ink As Color = Color.FromArgb(32, 47, 73)
    Public Shared ReadOnly Danger As Color = Color.FromArgb(207, 66, 85)
    Public Shared ReadOnly Muted As Color = Color.FromArgb(100, 116, 139)
    Public Shared ReadOnly AccentSoft As Color = Color.FromArgb(229, 239, 255)
    Public Shared ReadOnly Green As Color = Color.FromArgb(55, 163, 112)
    Public Shared ReadOnly Purple As Color = Color.FromArgb(136, 101, 222)
    Public Shared ReadOnly Orange As Color = Color.FromArgb(231, 151, 49)
    Public Shared ReadOnly Teal As Color = Color.FromArgb(40, 159, 177)

    ''' <summary>
    ''' A private constructor means the class cannot be instantiated and is used only through its
    ''' shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>강조색을 주 잉크색에 섞어 상태 글자 대비를 확보한다.</summary>
    Public Shared Function StatusInk(accentColor As Color) As Color
        Return UiGeometry.Mix(accentColor, Ink, 0.5F)
    End Function

    ''' <summary>96DPI 기준의 논리 크기를 현재 화면과 모니터 DPI에 맞춘다.</summary>
    Public Shared Function Scale(controlValue As Control, logical As Integer) As Integer
        ' The control's own DeviceDpi is used, so a control on a second monitor scales to that
        ' monitor. For example, at 144 DPI a logical 95 gives 95*144/96 = 142.5, which CInt rounds
        ' to even, giving 142.
        Return CInt(CDbl(logical) * controlValue.DeviceDpi / 96.0R)
    End Function

    ''' <summary>
    ''' The panel has one full-width column, docks to the top and auto-sizes, so added controls
    ''' stack vertically and the panel's height grows to fit them; inset is uniform padding on all
    ''' sides.
    ''' </summary>
    Public Shared Function Stack(Optional inset As Integer = 0) As TableLayoutPanel
        Dim panel = New TableLayoutPanel With {
            .Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1,
            .Margin = New Padding(0), .Padding = New Padding(inset),
            .BackColor = Color.Transparent}
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        Return panel
    End Function

    Public Shared Function Card(Optional inset As Integer = 18) As SurfacePanel
        Return New SurfacePanel With {.Dock = DockStyle.Fill, .Padding = New Padding(inset),
                                      .Margin = New Padding(0), .SurfaceColor = Color.White}
    End Function

    ''' <summary>
    ''' Only SoftButton instances carry a glyph; any other Button is left unchanged without error.
    ''' </summary>
    Public Shared Sub SetGlyph(buttonValue As Button, glyph As UiGlyph)
        Dim softButton = TryCast(buttonValue, SoftButton)
        If softButton IsNot Nothing Then softButton.Glyph = glyph
    End Sub

    ''' <summary>
    ''' The font and the 96-DPI AutoScaleDimensions give WinForms its baseline for Dpi auto-scaling.
    ''' Each form gets its own icon instance, which is disposed together with that form.
    ''' </summary>
    Public Shared Sub Apply(formValue As Form)
        formValue.Font = New Font("맑은 고딕", 10.0F)
        formValue.AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        formValue.AutoScaleMode = AutoScaleMode.Dpi
        formValue.BackColor = Canvas
        formValue.ForeColor = Ink
        formValue.StartPosition = FormStartPosition.CenterScreen
        Dim appIcon = AppBrand.CreateIcon()
        formValue.Icon = appIcon
        AddHandler formValue.Disposed, Sub() appIcon.Dispose()
        ' 창 전체가 작업영역 밖으로 나가지 않게 현재 위치를 보존한 채 경계로 되돌린다.
        AddHandler formValue.Shown, Sub()
                                        ' MinimumSize is shrunk to the work area first because the
                                        ' form enforces it, and would otherwise stop the Bounds
                                        ' below from making the form smaller. Example: a 1280x720
                                        ' work area at 0,0 with a 970x610 form at (500,300) gives
                                        ' left = max(0, min(500, 310)) = 310 and top = max(0,
                                        ' min(300, 110)) = 110.
                                        Dim area = Screen.FromControl(formValue).WorkingArea
                                        formValue.MinimumSize = New Size(Math.Min(formValue.MinimumSize.Width, area.Width),
                                                                         Math.Min(formValue.MinimumSize.Height, area.Height))
                                        ' Maximized and minimized windows are skipped because
                                        ' their window state, not Bounds, controls where they sit.
                                        If formValue.WindowState = FormWindowState.Normal Then
                                            Dim width = Math.Min(formValue.Width, area.Width)
                                            Dim height = Math.Min(formValue.Height, area.Height)
                                            Dim left = Math.Max(area.Left, Math.Min(formValue.Left, area.Right - width))
                                            Dim top = Math.Max(area.Top, Math.Min(formValue.Top, area.Bottom - height))
                                            formValue.Bounds = New Rectangle(left, top, width, height)
                                        End If
                                    End Sub
    End Sub

    ''' <summary>
    ''' A primary button is filled with Accent, has white text and no outline. A secondary button is
    ''' white, uses Ink text and shows an outline. Both have a fixed 100x42 minimum size.
    ''' </summary>
    Public Shared Function Button(textValue As String, Optional primary As Boolean = False) As Button
        Return New SoftButton With {.Text = textValue, .AutoSize = True,
                                    .BackColor = If(primary, Accent, Color.White),
                                    .ForeColor = If(primary, Color.White, Ink),
                                    .ShowOutline = Not primary,
                                    .Cursor = Cursors.Hand, .MinimumSize = New Size(100, 42)}
    End Function

    Public Shared Function Label(textValue As String, Optional points As Single = 10.0F, Optional bold As Boolean = False) As Label
        Return New Label With {.Text = textValue, .AutoSize = True, .Font = New Font("맑은 고딕", points, If(bold, FontStyle.Bold, FontStyle.Regular)), .ForeColor = Ink, .Margin = New Padding(0, 4, 0, 8)}
    End Function

    ''' <summary>
    ''' Unlike Label, this sets no AutoSize and leaves sizing to WrappingLabel.
    ''' </summary>
    Public Shared Function WrappedLabel(textValue As String, Optional points As Single = 10.0F, Optional bold As Boolean = False) As Label
        Return New WrappingLabel With {.Text = textValue, .Font = New Font("맑은 고딕", points, If(bold, FontStyle.Bold, FontStyle.Regular)), .ForeColor = Ink, .Margin = New Padding(0, 4, 0, 8)}
    End Function

    Public Shared Function Actions() As FlowLayoutPanel
        Return New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True, .Margin = New Padding(0), .Padding = New Padding(0, 4, 0, 4)}
    End Function

    Public Shared Function Grid() As DataGridView
        Dim gridValue = New SmoothDataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False,
            .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoGenerateColumns = True, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None,
            .RowHeadersVisible = False, .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize,
            .CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal,
            .GridColor = Color.FromArgb(231, 236, 242)}
        gridValue.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 254)
        gridValue.ColumnHeadersDefaultCellStyle.ForeColor = Ink
        gridValue.ColumnHeadersDefaultCellStyle.Padding = New Padding(4, 8, 4, 8)
        gridValue.ColumnHeadersDefaultCellStyle.Font = New Font("맑은 고딕", 9.5F, FontStyle.Bold)
        gridValue.DefaultCellStyle.Padding = New Padding(4)
        gridValue.DefaultCellStyle.SelectionBackColor = Color.FromArgb(232, 241, 255)
        gridValue.DefaultCellStyle.SelectionForeColor = Ink
        gridValue.DefaultCellStyle.NullValue = String.Empty
        ' This 46 is only a starting value; ApplyGridMetrics replaces it with a DPI-scaled height
        ' once the handle exists.
        gridValue.RowTemplate.Height = 46
        ' Metrics are reapplied on handle creation, DPI change and font change, because Scale
        ' reads DeviceDpi and the row height depends on Font.Height.
        AddHandler gridValue.HandleCreated, Sub(sender, e) ApplyGridMetrics(gridValue)
        AddHandler gridValue.DpiChangedAfterParent, Sub(sender, e) ApplyGridMetrics(gridValue)
        AddHandler gridValue.FontChanged, Sub(sender, e) ApplyGridMetrics(gridValue)
        gridValue.AlternatingRowsDefaultCellStyle.BackColor = Color.White

        ' With AutoGenerateColumns, columns can be regenerated on every binding, so this handler
        ' runs again each time. It hides the Id, RowVersion and Archived columns by name, gives
        ' the other columns a 95-logical minimum width, and formats Long, Integer and Decimal
        ' columns as N0, right-aligned.
        AddHandler gridValue.DataBindingComplete, Sub(sender, e)
            ApplyGridMetrics(gridValue)
            For Each column As DataGridViewColumn In gridValue.Columns
                If column.Name = "Id" OrElse column.Name = "RowVersion" OrElse column.Name = "Archived" Then
                    column.Visible = False
                Else
                    column.MinimumWidth = Scale(gridValue, 95)
                    If column.ValueType Is GetType(Long) OrElse column.ValueType Is GetType(Integer) OrElse column.ValueType Is GetType(Decimal) Then
                        column.DefaultCellStyle.Format = "N0"
                        column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    End If
                End If
            Next
        End Sub

        ' Only non-null values in columns whose name ends with "일시" are converted through
        ' DbTime.ToLocalDisplay. On a FormatException, FormattingApplied stays False and the raw
        ' value is displayed.
        AddHandler gridValue.CellFormatting, Sub(sender, e)
            If e.ColumnIndex >= 0 AndAlso e.Value IsNot Nothing AndAlso e.Value IsNot DBNull.Value AndAlso gridValue.Columns(e.ColumnIndex).Name.EndsWith("일시", StringComparison.Ordinal) Then
                Try
                    e.Value = Common.DbTime.ToLocalDisplay(Convert.ToString(e.Value))
                    e.FormattingApplied = True
                Catch ex As FormatException
                End Try
            End If
        End Sub

        AddHandler gridValue.CellPainting, Sub(sender, e)
            ' Custom drawing applies only to data cells of the "상태" column; header cells (index
            ' -1) and all other columns paint normally.
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse gridValue.Columns(e.ColumnIndex).Name <> "상태" OrElse e.Value Is Nothing Then Return
            e.PaintBackground(e.ClipBounds, True)
            e.Paint(e.ClipBounds, DataGridViewPaintParts.Border)
            ' Saving and restoring the graphics state keeps the clip and the smoothing change from
            ' leaking into how later cells are painted.
            Dim state = e.Graphics.Save()
            Try
                e.Graphics.SetClip(e.ClipBounds, Drawing2D.CombineMode.Intersect)
                Dim text = Convert.ToString(e.Value)
                ' Substring checks run in order, so text that matches both the Orange group and
                ' the Danger group is coloured Orange. Green needs an exact match, and anything
                ' unmatched falls to Muted.
                Dim accentColor = If(text.Contains("수리") OrElse text.Contains("점검") OrElse text.Contains("세척"), Orange,
                              If(text.Contains("분실") OrElse text.Contains("폐기"), Danger,
                              If(text = "사용" OrElse text = "대여가능", Green, Muted)))
                ' Example at 96 DPI with a 120x46 cell and text 40 wide: width = min(120-20,
                ' 40+18) = 58, height = min(40, 26) = 26, and the pill's top offset is (46-26)/2 =
                ' 10.
                Dim margin = Scale(gridValue, 10), width = Math.Min(e.CellBounds.Width - margin * 2,
                    TextRenderer.MeasureText(text, gridValue.Font).Width + Scale(gridValue, 18)), height = Math.Min(e.CellBounds.Height - 6, Scale(gridValue, 26))
                ' A very narrow or short cell can make width or height non-positive; then no pill
                ' or text is drawn and only the background and border remain.
                If width > 0 AndAlso height > 0 Then
                    Dim bounds = New RectangleF(e.CellBounds.Left + margin, e.CellBounds.Top + (e.CellBounds.Height - height) / 2.0F, width, height)
                    ' The pill is a rounded path with a 9-logical radius, filled with a tint that
                    ' Mix derives from the accent and white.
                    Using path = UiGeometry.Rounded(bounds, Scale(gridValue, 9)), brush = New SolidBrush(UiGeometry.Mix(accentColor, Color.White, 0.9F))
                        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                        e.Graphics.FillPath(brush, path)
                    End Using
                    TextRenderer.DrawText(e.Graphics, text, gridValue.Font, Rectangle.Round(bounds), UiTheme.StatusInk(accentColor),
                        TextFormatFlags.EndEllipsis Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.PreserveGraphicsClipping Or TextFormatFlags.PreserveGraphicsTranslateTransform)
                End If
            Finally
                e.Graphics.Restore(state)
            End Try
            ' The focus rectangle is drawn only on selected cells. Setting Handled stops the
            ' default painting, which would otherwise draw over the pill.
            If (e.State And DataGridViewElementStates.Selected) <> 0 Then
                e.Paint(e.ClipBounds, DataGridViewPaintParts.Focus)
            End If
            e.Handled = True
        End Sub
        Return gridValue
    End Function

    Private Shared Sub ApplyGridMetrics(gridValue As DataGridView)
        ' Returns early on a disposed grid, because the calls below would touch a disposed
        ' control.
        If gridValue.IsDisposed Then Return
        ' The row height is the larger of 46 logical and the font height plus 16 logical. For
        ' example, at 192 DPI with a font height of 34, max(92, 34+32) = 92.
        Dim height = Math.Max(Scale(gridValue, 46), gridValue.Font.Height + Scale(gridValue, 16))
        gridValue.RowTemplate.Height = height
        gridValue.DefaultCellStyle.Padding = New Padding(Scale(gridValue, 4))
        gridValue.ColumnHeadersDefaultCellStyle.Padding = New Padding(Scale(gridValue, 4), Scale(gridValue, 8), Scale(gridValue, 4), Scale(gridValue, 8))
        ' Rows that already exist do not pick up RowTemplate changes, so each row is resized; the
        ' comparison avoids layout work on rows already at that height.
        For Each row As DataGridViewRow In gridValue.Rows
            If row.Height <> height Then row.Height = height
        Next
        For Each column As DataGridViewColumn In gridValue.Columns
            ' Only visible columns get the new minimum width; hidden bookkeeping columns keep
            ' their previous value.
            If column.Visible Then column.MinimumWidth = Scale(gridValue, 95)
        Next
        ' Invalidating forces a repaint, so the status pills are redrawn at the new scale.
        gridValue.Invalidate()
    End Sub
End Class
End Namespace
