' Draws a ring chart of the current assets, with the total in the centre and a three-row legend
' below it. SetSummary clamps the incoming counts into three fields, writes an accessible
' description and requests a repaint. OnPaint reads only those fields. The green arc is for ready
' assets, the orange arc is for assets in service, and the rest of the grey track stays visible.
' Until SetSummary is called the fields are zero, so the ring shows only its track and a total of
' 0.
Imports System.Drawing.Drawing2D
Imports RentalManager.Core.Models

Namespace UI
''' <summary>
''' 현재 운영 자산의 상태 분포를 표시한다.
''' 기간별 가동률이 아닌 값을 가동률로 표기하지 않도록 중앙 숫자는 총 자산으로 둔다.
''' </summary>
Public NotInheritable Class AssetOverview
    Inherits Control

    ''' <summary>
    ''' Total asset count, never negative once SetSummary has run.
    ''' </summary>
    Private _total As Long
    ''' <summary>
    ''' Ready count, clamped to the range 0.._total.
    ''' </summary>
    Private _ready As Long
    ''' <summary>
    ''' Service count, clamped to 0..(_total - _ready), so ready plus service never exceeds the
    ''' total and the two arcs never pass 360 degrees.
    ''' </summary>
    Private _service As Long

    Public Sub New()
        ' All painting happens in OnPaint into an off-screen buffer. ResizeRedraw repaints on
        ' every resize because the ring and legend positions come from Width and Height.
        SetStyle(
            ControlStyles.UserPaint Or
            ControlStyles.ResizeRedraw Or
            ControlStyles.AllPaintingInWmPaint Or
            ControlStyles.OptimizedDoubleBuffer,
            True)
        BackColor = Color.White
        Dock = DockStyle.Fill
        AccessibleName = "보유 자산 상태 분포"
    End Sub

    Public Sub SetSummary(summary As DashboardSummary)
        If summary Is Nothing Then
            Throw New ArgumentNullException(NameOf(summary))
        End If

        ' Example of the clamping: Assets 10, AvailableAssets 12, ServiceAssets 5 gives total 10,
        ' ready 10 and service 0. A negative Assets value becomes 0.
        _total = Math.Max(0L, summary.Assets)
        _ready = Math.Max(0L, Math.Min(_total, summary.AvailableAssets))
        _service = Math.Max(0L, Math.Min(_total - _ready, summary.ServiceAssets))
        AccessibleDescription =
            $"전체 {_total:N0}개, 대여가능 {_ready:N0}개, 점검·세척·수리 {_service:N0}개. 기간별 가동률이 아닙니다."
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The saved state is restored in Finally, so the anti-alias setting does not stay on the
        ' shared Graphics, even on the early Return below.
        Dim state = e.Graphics.Save()
        Try
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            Dim factor = DeviceDpi / 96.0F
            Dim centerX = Width / 2.0F
            ' The diameter is capped at 120 DPI-scaled pixels, at the width less 30, and at 48% of
            ' the height, which keeps the lower part free for the legend. Example: at 96 DPI in a
            ' 200x300 control this is min(120, 170, 144) = 120.
            Dim diameter = Math.Min(120 * factor, Math.Min(Width - 30, Height * 0.48F))
            If diameter < 20 Then Return
            Dim rect = New RectangleF(centerX - diameter / 2, 9 * factor, diameter, diameter)
            Dim thickness = 12 * factor
            Using track As New Pen(Color.FromArgb(237, 242, 250), thickness)
                e.Graphics.DrawEllipse(track, rect)
            End Using

            If _total > 0 Then
                ' Example: total 10, ready 6, service 3 gives sweeps of 216 and 108 degrees. The
                ' last 36 degrees of grey track stay uncovered for the remaining asset.
                Dim availableSweep = CSng(_ready / _total * 360)
                Dim serviceSweep = CSng(_service / _total * 360)
                Using available As New Pen(UiTheme.Green, thickness)
                    ' Arcs start at -90 degrees (12 o'clock) and run clockwise. The service arc
                    ' starts where the ready arc ends.
                    If availableSweep > 0 Then e.Graphics.DrawArc(available, rect, -90, availableSweep)
                End Using
                Using service As New Pen(UiTheme.Orange, thickness)
                    If serviceSweep > 0 Then e.Graphics.DrawArc(service, rect, -90 + availableSweep, serviceSweep)
                End Using
            End If

            Using bigFont As New Font(Font.FontFamily, 22, FontStyle.Bold), captionFont As New Font(Font.FontFamily, 9)
                ' The total sits in a band that starts 32% of the way down the ring. The caption
                ' below starts at 67%.
                TextRenderer.DrawText(e.Graphics, _total.ToString("N0"), bigFont,
                                      New Rectangle(CInt(rect.Left), CInt(rect.Top + diameter * 0.32F), CInt(diameter), CInt(37 * factor)),
                                      UiTheme.Ink, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                                      TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis)
                TextRenderer.DrawText(e.Graphics, "전체 자산", captionFont,
                                      New Rectangle(CInt(rect.Left), CInt(rect.Top + diameter * 0.67F), CInt(diameter), CInt(20 * factor)),
                                      UiTheme.Muted, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                                      TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine)

                Dim labels = {"대여가능", "점검 · 세척 · 수리", "그 외 상태 / 사용 제한"}
                ' The third row is the remainder. It cannot go negative after the clamping in
                ' SetSummary.
                Dim values = {_ready, _service, Math.Max(0, _total - _ready - _service)}
                Dim colours = {UiTheme.Green, UiTheme.Orange, UiTheme.Muted}
                ' The legend starts 28 scaled pixels below the ring diameter, and rows are spaced
                ' 30 scaled pixels apart.
                Dim y = CInt(diameter + 28 * factor)
                For i = 0 To 2
                    Dim rowY = y + CInt(i * 30 * factor)
                    Using dot As New SolidBrush(colours(i))
                        e.Graphics.FillEllipse(dot, 3 * factor, rowY + 5 * factor, 7 * factor, 7 * factor)
                    End Using
                    ' The label box starts right of the colour dot and leaves about 63 scaled
                    ' pixels free for the value column. Its width is at least 1, so a very narrow
                    ' control still gets a valid rectangle.
                    TextRenderer.DrawText(e.Graphics, labels(i), captionFont,
                                          New Rectangle(CInt(17 * factor), rowY, Math.Max(1, Width - CInt(80 * factor)), CInt(24 * factor)),
                                          UiTheme.Ink, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or
                                          TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
                    ' Each value is right-aligned in a 62-pixel column that ends 3 scaled pixels
                    ' before the right edge.
                    TextRenderer.DrawText(e.Graphics, values(i).ToString("N0"), captionFont,
                                          New Rectangle(Width - CInt(65 * factor), rowY, CInt(62 * factor), CInt(24 * factor)),
                                          UiTheme.Ink, TextFormatFlags.VerticalCenter Or TextFormatFlags.Right Or
                                          TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
                Next
            End Using
        Finally
            e.Graphics.Restore(state)
        End Try
    End Sub
End Class
End Namespace
