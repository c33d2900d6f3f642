' Draws a clickable dashboard card as an owner-painted Button. The card has a rounded face, a
' coloured icon square with a glyph, a title from Text, an optional large metric value and a
' caption. Hover and focus change the border colour, so the mouse and focus overrides only record
' state and invalidate. All offsets are design values at 96 DPI, multiplied by DeviceDpi / 96.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace UI
Public NotInheritable Class DashboardTile
    Inherits Button

    ''' <summary>
    ''' Set by mouse enter and leave and read by OnPaint to choose the border colour.
    ''' </summary>
    Private _hover As Boolean

    Public Property Glyph As UiGlyph = UiGlyph.Box
    Public Property AccentColor As Color = Color.FromArgb(52, 131, 244)
    Public Property MetricValue As String = "—"
    Public Property Caption As String = ""
    ''' <summary>
    ''' False gives an action tile: a tinted face, a smaller icon and no metric line.
    ''' </summary>
    Public Property IsMetric As Boolean = True

    Public Sub New()
        ' UserPaint and AllPaintingInWmPaint give OnPaint full control of drawing. Double
        ' buffering avoids flicker, and ResizeRedraw repaints the whole tile when its size
        ' changes.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or
                    ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True)
        Me.AutoSize = False
        Me.FlatStyle = FlatStyle.Flat
        Me.SetStyle(ControlStyles.Opaque, False)
        Me.UseVisualStyleBackColor = False
        Me.FlatAppearance.BorderSize = 0
        Me.BackColor = UiTheme.Canvas
        Me.Size = New Size(180, 124)
        Me.Cursor = Cursors.Hand
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _hover = True : MyBase.OnMouseEnter(e) : Invalidate()
    End Sub
    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = False : MyBase.OnMouseLeave(e) : Invalidate()
    End Sub
    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e) : Invalidate()
    End Sub
    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e) : Invalidate()
    End Sub

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        ' The button's own background drawing is replaced, so no default flat button face shows
        ' around the rounded card.
        UiGeometry.PaintButtonBackground(Me, e.Graphics)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        UiGeometry.PaintButtonBackground(Me, e.Graphics)
        ' Stops before building shapes from rectangles that would have zero or negative size.
        If Me.Width < 4 OrElse Me.Height <= 4 Then Return
        ' Saved and restored in Finally, so the AntiAlias setting does not leak into later
        ' painting of this Graphics.
        Dim state = e.Graphics.Save()
        Try
            ' Example: at 144 DPI the scale is 1.5, so inner is 24 px and the corner radius is 24
            ' px.
            Dim dpiScale = Me.DeviceDpi / 96.0F
            Dim inner = CInt(16 * dpiScale)
            Dim face = If(IsMetric, Color.White, UiGeometry.Mix(AccentColor, Color.White, 0.955F))
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            ' The card is inset 1 px on the left and top, and its height is reduced by 4. The
            ' border is 1 px per scale unit and uses a lighter accent colour while the tile is
            ' hovered or focused.
            Using path = UiGeometry.Rounded(New RectangleF(1, 1, Me.Width - 2, Me.Height - 4), 16 * dpiScale), fill As New SolidBrush(face),
                border As New Pen(If(_hover OrElse Me.Focused, UiGeometry.Mix(AccentColor, Color.White, 0.5F), Color.FromArgb(225, 234, 246)), dpiScale)
                e.Graphics.FillPath(fill, path) : e.Graphics.DrawPath(border, path)
            End Using

            ' The icon is 34 or 28 design pixels; at 1.5 scale it is 51 or 42 px.
            Dim iconSize = CInt((If(IsMetric, 34, 28)) * dpiScale)
            Using iconPath = UiGeometry.Rounded(New RectangleF(inner, inner, iconSize, iconSize), 9 * dpiScale),
                iconBrush As New SolidBrush(AccentColor)
                e.Graphics.FillPath(iconBrush, iconPath)
            End Using
            ' The glyph fills the middle 60% of the square. For example, a 34 px square gets a
            ' 20.4 px glyph offset 6.8 px on each side.
            UiIcons.Draw(e.Graphics, Glyph, New RectangleF(inner + iconSize * 0.2F, inner + iconSize * 0.2F, iconSize * 0.6F, iconSize * 0.6F), Color.White)

            Dim textX = inner + iconSize + CInt(9 * dpiScale)
            Using titleFont As New Font(Me.Font.FontFamily, 9.5F, FontStyle.Bold), captionFont As New Font(Me.Font.FontFamily, 8.5F)
                ' The title sits in a row as tall as the icon, to its right. Math.Max(1, …) keeps
                ' the width positive on narrow tiles, and the Preserve flags keep the clip and
                ' translation set on the Graphics.
                TextRenderer.DrawText(e.Graphics, Me.Text, titleFont, New Rectangle(textX, inner, Math.Max(1, Me.Width - textX - inner), iconSize),
                                      UiTheme.Ink, TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or
                                                        TextFormatFlags.EndEllipsis Or TextFormatFlags.PreserveGraphicsClipping Or TextFormatFlags.PreserveGraphicsTranslateTransform)
                If IsMetric Then
                    Using metricFont As New Font(Me.Font.FontFamily, 22.0F, FontStyle.Bold)
                        ' The metric row starts 57 design pixels from the top and is 39 high,
                        ' spanning the full width inside the margins.
                        TextRenderer.DrawText(e.Graphics, MetricValue, metricFont,
                                              New Rectangle(inner, CInt(57 * dpiScale), Math.Max(1, Me.Width - inner * 2), CInt(39 * dpiScale)), UiTheme.Navy,
                                              TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or
                                                        TextFormatFlags.EndEllipsis Or TextFormatFlags.PreserveGraphicsClipping Or TextFormatFlags.PreserveGraphicsTranslateTransform)
                    End Using
                End If
                ' The caption is anchored 30 design pixels above the bottom, so it stays at the
                ' bottom when the tile is made taller.
                TextRenderer.DrawText(e.Graphics, Caption, captionFont,
                                      New Rectangle(inner, Me.Height - CInt(30 * dpiScale), Math.Max(1, Me.Width - inner * 2), CInt(20 * dpiScale)), UiTheme.Muted,
                                      TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or
                                                        TextFormatFlags.EndEllipsis Or TextFormatFlags.PreserveGraphicsClipping Or TextFormatFlags.PreserveGraphicsTranslateTransform)
            End Using
            ' The focus rectangle is drawn only when keyboard cues are active. It is skipped when
            ' the 7-unit inset collapses the rectangle on a very small tile.
            If Me.Focused AndAlso Me.ShowFocusCues Then
                Dim inset = UiTheme.Scale(Me, 7)
                Dim rect = Rectangle.Inflate(Me.ClientRectangle, -inset, -inset)
                If rect.Width > 0 AndAlso rect.Height > 0 Then ControlPaint.DrawFocusRectangle(e.Graphics, rect, AccentColor, face)
            End If
        Finally
            e.Graphics.Restore(state)
        End Try
    End Sub
End Class
End Namespace
