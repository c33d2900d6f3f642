' Paints a decorative picture clipped to the rounded surface. When Scene is "hills" it draws
' layered hills and a sun. "camera" and "office" get vector drawings, and any other value gets
' overlapping triangles. The drawings use a fixed 100-unit box scaled to
' LayoutMetrics.EquipmentSize, which GuideTextWidth also uses so text can stop before them.
' WelcomePanel uses the hills scene as a setup-screen side panel: logo, brand name, headline,
' description and a three-step progress list driven by stepIndex.
Imports System.Drawing.Drawing2D
Imports RentalManager.Core.Models
Imports RentalManager.Core.Services
Imports RentalManager.Data.Models

Namespace UI
#Disable Warning GDI001
Public Class ScenePanel
    Inherits SurfacePanel

    Public Property Scene As String = "hills"

    Public Sub New()
        SurfaceColor = Color.FromArgb(237, 246, 255)
        Outline = Color.FromArgb(222, 234, 250)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Under 4 pixels the inset rectangle below would have no positive size.
        If Width < 4 OrElse Height < 4 Then Return
        Dim state = e.Graphics.Save()
        Try
            ' This is the same 1-pixel side inset and 5-pixel height cut that GuideTextWidth
            ' assumes.
            Dim rect = New RectangleF(1, 1, Width - 2, Height - 5)
            If rect.Width <= 0 OrElse rect.Height <= 0 Then Return
            Using path = UiGeometry.Rounded(rect, UiTheme.Scale(Me, CornerRadius))
                ' Clipping to the rounded path keeps every drawing inside the surface corners.
                e.Graphics.SetClip(path, CombineMode.Intersect)
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                If Scene = "hills" Then
                    DrawHills(e.Graphics, rect)
                Else
                    ' The DPI factor only scales the gap between the drawing and the right edge.
                    DrawEquipment(e.Graphics, rect, Scene, DeviceDpi / 96.0F)
                End If
            End Using
        Finally
            e.Graphics.Restore(state)
        End Try
    End Sub

    Private Overloads Shared Sub DrawHills(g As Graphics, r As RectangleF)
        ' The sun's diameter is 80% of the height, and its left edge sits 1.55 heights left of the
        ' right edge.
        Dim sun = New RectangleF(r.Right - r.Height * 1.55F, r.Top + 5F, r.Height * 0.8F, r.Height * 0.8F)
        Using brush As SolidBrush = New SolidBrush(Color.FromArgb(255, 244, 213))
            g.FillEllipse(brush, sun)
        End Using
        For i = 0 To 2
            ' Three hills, each 12% of the height lower than the one before, painted back to
            ' front. The Bezier offsets (35, 60 and so on) are fixed pixels and are not
            ' DPI-scaled.
            Dim y = r.Top + r.Height * (0.62F + i * 0.12F)
            Using p As New GraphicsPath()
                p.AddBezier(r.Left, y + 35, r.Left + r.Width * 0.22F, y - 12, r.Left + r.Width * 0.31F, y + 50, r.Left + r.Width * 0.49F, y - 2)
                p.AddBezier(r.Left + r.Width * 0.49F, y - 2, r.Left + r.Width * 0.6F, y - 60, r.Left + r.Width * 0.75F, y - 45, r.Right, y - 7)
                p.AddLine(r.Right, y - 7, r.Right, r.Bottom)
                p.AddLine(r.Right, r.Bottom, r.Left, r.Bottom)
                p.CloseFigure()
                Using brush As SolidBrush = New SolidBrush(If(i = 0, Color.FromArgb(205, 224, 245), If(i = 1, Color.FromArgb(173, 210, 233), Color.FromArgb(146, 193, 219))))
                    g.FillPath(brush, p)
                End Using
            End Using
        Next
        ' This gradient goes from almost opaque near-white at the left to fully transparent at the
        ' right, washing out the left part of the scene.
        Using fade = New LinearGradientBrush(r, Color.FromArgb(251, 253, 255), Color.FromArgb(0, 251, 253, 255), LinearGradientMode.Horizontal)
            g.FillRectangle(fade, r)
        End Using
    End Sub

    Private Shared Sub DrawEquipment(g As Graphics, r As RectangleF, kind As String, factor As Single)
        Dim iconSize = LayoutMetrics.EquipmentSize(r.Width, r.Height)
        If iconSize <= 0 Then Return
        Dim state = g.Save()
        Try
            ' The origin moves to the vertically centred drawing box, 14 scaled pixels in from the
            ' right. The scale then maps 100 units to iconSize; for example, iconSize 64 gives a
            ' scale of 0.64.
            g.TranslateTransform(r.Right - iconSize - 14 * factor, r.Top + (r.Height - iconSize) / 2)
            g.ScaleTransform(iconSize / 100, iconSize / 100)
            Using shadowBrush As SolidBrush = New SolidBrush(Color.FromArgb(20, 38, 62, 110))
                ' A faint shadow ellipse near the bottom of the 100-unit box, drawn under every
                ' shape.
                g.FillEllipse(shadowBrush, 0, 78, 100, 12)
            End Using
            If kind = "camera" Then
                Using dark As SolidBrush = New SolidBrush(Color.FromArgb(37, 58, 86)), blue As SolidBrush = New SolidBrush(Color.FromArgb(68, 104, 149)), lens As SolidBrush = New SolidBrush(Color.FromArgb(161, 205, 238)), rim As Pen = New Pen(Color.FromArgb(191, 215, 241), 3)
                    Using body = UiGeometry.Rounded(New RectangleF(4, 22, 90, 58), 11)
                        g.FillPath(dark, body)
                        g.FillRectangle(dark, 25, 13, 32, 13)
                        g.FillEllipse(blue, 28, 26, 46, 46)
                        g.DrawEllipse(rim, 32, 30, 38, 38)
                        g.FillEllipse(lens, 42, 40, 17, 17)
                        g.FillRectangle(lens, 78, 30, 8, 5)
                    End Using
                End Using
            ElseIf kind = "office" Then
                Using stroke As Pen = New Pen(Color.FromArgb(69, 110, 164), 4), paper As SolidBrush = New SolidBrush(Color.FromArgb(184, 216, 241)), dark As SolidBrush = New SolidBrush(Color.FromArgb(108, 142, 188))
                    Using board = UiGeometry.Rounded(New RectangleF(13, 11, 75, 51), 5)
                        g.FillPath(paper, board)
                        g.DrawPath(stroke, board)
                        g.FillPolygon(dark, New PointF() {New PointF(13, 65), New PointF(88, 65), New PointF(99, 82), New PointF(2, 82)})
                    End Using
                End Using
            Else
                Using orange As SolidBrush = New SolidBrush(Color.FromArgb(242, 182, 98)), shade As SolidBrush = New SolidBrush(Color.FromArgb(190, 127, 54)), line As Pen = New Pen(Color.FromArgb(92, 124, 146), 2)
                    g.FillPolygon(orange, New PointF() {New PointF(7, 81), New PointF(49, 14), New PointF(96, 81)})
                    g.FillPolygon(shade, New PointF() {New PointF(24, 81), New PointF(49, 28), New PointF(67, 81)})
                    g.DrawLines(line, New PointF() {New PointF(3, 87), New PointF(49, 10), New PointF(99, 87)})
                End Using
            End If
        Finally
            g.Restore(state)
        End Try
    End Sub
End Class
#Enable Warning GDI001

Public NotInheritable Class WelcomePanel
    Inherits ScenePanel

    ''' <summary>
    ''' Steps before stepIndex show a check mark, the step at stepIndex is bold, and every step up
    ''' to it uses the accent colour. Example: with stepIndex 1, the first step is checked and
    ''' accented, the second is bold and accented, and the third is muted.
    ''' </summary>
    Public Sub New(stepIndex As Integer, headline As String, description As String)
        Shadow = False
        Dock = DockStyle.Fill
        Padding = New Padding(24, 30, 24, 24)
        Dim stack = UiTheme.Stack(0)
        Dim logo = AppBrand.CreateLogo(44)
        logo.Margin = New Padding(0, 0, 0, 14)
        stack.Controls.Add(logo)
        stack.Controls.Add(UiTheme.Label("RENTAL PRO", 18, True))
        ' The 215-pixel wrap width holds only until the first SizeChanged.
        Dim title = UiTheme.Label(headline, 14, True) : title.MaximumSize = New Size(215, 0) : title.Margin = New Padding(0, 28, 0, 12)
        stack.Controls.Add(title)
        Dim detail = UiTheme.Label(description, 9.5F, False) : detail.MaximumSize = New Size(215, 0) : detail.ForeColor = UiTheme.Muted : stack.Controls.Add(detail)
        Dim steps = New String() {"서버 로그인", "매장 설정", "업무 시작"}
        For i = 0 To 2
            Dim item = UiTheme.Label(If(i < stepIndex, "✓  ", $"{i + 1}   ") & steps(i), 10, i = stepIndex)
            item.ForeColor = If(i <= stepIndex, UiTheme.Accent, UiTheme.Muted)
            item.Margin = New Padding(0, If(i = 0, 30, 12), 0, 4)
            stack.Controls.Add(item)
        Next
        Controls.Add(stack)
        ' On each resize the headline and description wrap to the inner panel width less 4, but
        ' never narrower than 130 pixels.
        AddHandler SizeChanged, Sub()
                                    Dim labelWidth = Math.Max(130, Width - Padding.Horizontal - 4)
                                    title.MaximumSize = New Size(labelWidth, 0)
                                    detail.MaximumSize = New Size(labelWidth, 0)
                                End Sub
    End Sub
End Class

End Namespace
