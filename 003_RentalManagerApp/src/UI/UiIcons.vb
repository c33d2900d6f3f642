' Draws a fixed set of outline icons with GDI+ into any rectangle in a single colour. Each glyph
' is described in a 24-by-24 design grid. Draw maps that grid onto the target bounds with a
' translate-and-scale transform, then strokes or fills the shapes. It restores the caller's
' Graphics state afterwards.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace UI
    Public NotInheritable Class UiIcons
        Private Sub New()
        End Sub

        Public Shared Sub Draw(graphics As Graphics, glyph As UiGlyph, bounds As RectangleF, colorValue As Color)
            ' None, or an empty or inverted rectangle, draws nothing; this also keeps the scale
            ' factors below from being zero or negative.
            If glyph = UiGlyph.None OrElse bounds.Width <= 0 OrElse bounds.Height <= 0 Then Return
            ' The saved state holds the transform and smoothing mode changed below, so the Finally
            ' block hands the Graphics back unchanged even if a draw call throws.
            Dim state = graphics.Save()
            Try
                graphics.SmoothingMode = SmoothingMode.AntiAlias
                graphics.TranslateTransform(bounds.X, bounds.Y)
                ' Scales each axis on its own: bounds of 48 by 32 give factors 2 and about 1.33,
                ' so grid point (12,12) lands at (X+24, Y+16). Non-square bounds therefore stretch
                ' the icon instead of letterboxing it.
                graphics.ScaleTransform(bounds.Width / 24.0F, bounds.Height / 24.0F)
                ' Pen width is in grid units and scales with the transform, so 1.65 becomes 3.3
                ' pixels in 48-by-48 bounds. Round caps and joins keep short strokes from looking
                ' square, and Using disposes both pen and brush.
                Using pen As New Pen(colorValue, 1.65F)
                    Using brush As New SolidBrush(colorValue)
                        pen.StartCap = LineCap.Round
                        pen.EndCap = LineCap.Round
                        pen.LineJoin = LineJoin.Round
                        ' GDI+ arc angles are degrees measured clockwise from the positive x axis,
                        ' because y grows downward. A UiGlyph value without a Case here draws
                        ' nothing.
                        Select Case glyph
                            Case UiGlyph.Home
                                graphics.DrawLines(pen, {New PointF(3, 10), New PointF(12, 3), New PointF(21, 10)})
                                graphics.DrawLines(pen, {New PointF(5, 9), New PointF(5, 21), New PointF(10, 21), New PointF(10, 14), New PointF(14, 14), New PointF(14, 21), New PointF(19, 21), New PointF(19, 9)})
                            Case UiGlyph.People
                                ' Start 180 with sweep 180 traces the top half of the 16-by-14
                                ' ellipse, giving rounded shoulders whose ends the line at y=20
                                ' joins.
                                graphics.DrawEllipse(pen, 8, 3, 8, 8) : graphics.DrawArc(pen, 4, 13, 16, 14, 180, 180) : graphics.DrawLine(pen, 4, 20, 20, 20)
                                graphics.DrawArc(pen, 16, 5, 5, 6, 265, 145) : graphics.DrawArc(pen, 16, 13, 7, 10, 265, 85)
                            Case UiGlyph.Box
                                graphics.DrawPolygon(pen, {New PointF(3, 7), New PointF(12, 2), New PointF(21, 7), New PointF(21, 17), New PointF(12, 22), New PointF(3, 17)})
                                graphics.DrawLines(pen, {New PointF(3, 7), New PointF(12, 12), New PointF(21, 7)}) : graphics.DrawLine(pen, 12, 12, 12, 22) : graphics.DrawLine(pen, 8, 4, 17, 9)
                            Case UiGlyph.Camera
                                graphics.DrawLines(pen, {New PointF(3, 7), New PointF(7, 7), New PointF(9, 4), New PointF(15, 4), New PointF(17, 7), New PointF(21, 7), New PointF(21, 20), New PointF(3, 20), New PointF(3, 7)})
                                graphics.DrawEllipse(pen, 8, 9, 8, 8)
                            Case UiGlyph.Layers
                                graphics.DrawPolygon(pen, {New PointF(2, 7), New PointF(12, 2), New PointF(22, 7), New PointF(12, 12)}) : graphics.DrawLines(pen, {New PointF(2, 12), New PointF(12, 17), New PointF(22, 12)}) : graphics.DrawLines(pen, {New PointF(2, 17), New PointF(12, 22), New PointF(22, 17)})
                            Case UiGlyph.Calendar
                                graphics.DrawRectangle(pen, 3, 5, 18, 17) : graphics.DrawLine(pen, 3, 10, 21, 10) : graphics.DrawLine(pen, 7, 2, 7, 7) : graphics.DrawLine(pen, 17, 2, 17, 7)
                                ' Two rows of three dots, at x 6, 11 and 16 and y 13 and 18, each
                                ' a 2-unit filled circle below the header line at y=10.
                                For row = 0 To 1
                                    For column = 0 To 2
                                        graphics.FillEllipse(brush, 6 + column * 5, 13 + row * 5, 2, 2)
                                    Next
                                Next
                            Case UiGlyph.Document
                                graphics.DrawPolygon(pen, {New PointF(5, 2), New PointF(15, 2), New PointF(20, 7), New PointF(20, 22), New PointF(5, 22)}) : graphics.DrawLines(pen, {New PointF(15, 2), New PointF(15, 7), New PointF(20, 7)}) : graphics.DrawLine(pen, 9, 12, 16, 12) : graphics.DrawLine(pen, 9, 17, 16, 17)
                            Case UiGlyph.Truck
                                graphics.DrawRectangle(pen, 2, 5, 12, 12) : graphics.DrawLines(pen, {New PointF(14, 9), New PointF(18, 9), New PointF(22, 13), New PointF(22, 17), New PointF(14, 17)}) : graphics.DrawEllipse(pen, 5, 16, 5, 5) : graphics.DrawEllipse(pen, 16, 16, 5, 5)
                            Case UiGlyph.ReturnItem
                                ' The arc starts at -90 (the top) and sweeps 180 clockwise over
                                ' the right half of the circle, from (15,9) to (15,21). It meets
                                ' the end of the arrow shaft at y=9 and the base line at y=21.
                                graphics.DrawLines(pen, {New PointF(9, 3), New PointF(3, 9), New PointF(9, 15)}) : graphics.DrawLine(pen, 3, 9, 15, 9) : graphics.DrawArc(pen, 9, 9, 12, 12, -90, 180) : graphics.DrawLine(pen, 9, 21, 15, 21)
                            Case UiGlyph.Wallet
                                graphics.DrawRectangle(pen, 3, 6, 18, 15) : graphics.DrawLines(pen, {New PointF(3, 6), New PointF(17, 2), New PointF(17, 6)}) : graphics.DrawRectangle(pen, 15, 11, 7, 6) : graphics.FillEllipse(brush, 17, 13, 2, 2)
                            Case UiGlyph.Wrench
                                graphics.DrawArc(pen, 12, 2, 10, 10, 0, 275) : graphics.DrawLines(pen, {New PointF(13, 8), New PointF(3, 18), New PointF(6, 21), New PointF(16, 11)}) : graphics.DrawLine(pen, 22, 7, 17, 7) : graphics.DrawLine(pen, 17, 7, 17, 2)
                            Case UiGlyph.Chart
                                graphics.DrawLine(pen, 3, 3, 3, 21) : graphics.DrawLine(pen, 3, 21, 22, 21) : graphics.DrawRectangle(pen, 7, 12, 3, 6) : graphics.DrawRectangle(pen, 13, 8, 3, 10) : graphics.DrawRectangle(pen, 19, 4, 3, 14)
                            Case UiGlyph.Settings
                                ' Eight gear teeth at 45-degree steps, each a radial stroke from
                                ' radius 8 to 10.5 around the grid centre (12,12). Index 0 gives
                                ' (20,12)-(22.5,12) and index 2 gives (12,20)-(12,22.5).
                                For index = 0 To 7
                                    Dim angle = index * Math.PI / 4.0
                                    graphics.DrawLine(pen, CSng(12 + 8 * Math.Cos(angle)), CSng(12 + 8 * Math.Sin(angle)), CSng(12 + 10.5 * Math.Cos(angle)), CSng(12 + 10.5 * Math.Sin(angle)))
                                Next
                                graphics.DrawEllipse(pen, 5, 5, 14, 14) : graphics.DrawEllipse(pen, 9, 9, 6, 6)
                            Case UiGlyph.Search
                                graphics.DrawEllipse(pen, 3, 3, 13, 13) : graphics.DrawLine(pen, 14, 14, 21, 21)
                            Case UiGlyph.Bell
                                graphics.DrawArc(pen, 6, 3, 12, 14, 180, 180) : graphics.DrawLines(pen, {New PointF(6, 10), New PointF(5, 17), New PointF(3, 18), New PointF(21, 18), New PointF(19, 17), New PointF(18, 10)}) : graphics.DrawArc(pen, 9, 18, 6, 4, 0, 180)
                            Case UiGlyph.Help
                                ' Start 180 with sweep 250 draws the question mark's hook from the
                                ' left, over the top and down the right side. It ends just right
                                ' of the stem's top at (12,12).
                                graphics.DrawEllipse(pen, 2, 2, 20, 20) : graphics.DrawArc(pen, 8, 6, 8, 7, 180, 250) : graphics.DrawLine(pen, 12, 12, 12, 14) : graphics.FillEllipse(brush, 11, 17, 2, 2)
                            Case UiGlyph.Shield
                                graphics.DrawPolygon(pen, {New PointF(12, 2), New PointF(21, 6), New PointF(20, 15), New PointF(16, 20), New PointF(12, 23), New PointF(8, 20), New PointF(4, 15), New PointF(3, 6)}) : graphics.DrawLines(pen, {New PointF(8, 12), New PointF(11, 15), New PointF(17, 9)})
                            Case UiGlyph.Plus
                                graphics.DrawLine(pen, 12, 4, 12, 20) : graphics.DrawLine(pen, 4, 12, 20, 12)
                            Case UiGlyph.ArrowRight
                                graphics.DrawLine(pen, 3, 12, 21, 12) : graphics.DrawLines(pen, {New PointF(15, 6), New PointF(21, 12), New PointF(15, 18)})
                            Case UiGlyph.Refresh
                                ' The 285-degree sweep from 35 degrees leaves a 75-degree gap on
                                ' the right side, where the three-point arrowhead sits.
                                graphics.DrawArc(pen, 4, 4, 16, 16, 35, 285) : graphics.DrawLines(pen, {New PointF(21, 3), New PointF(20, 10), New PointF(14, 7)})
                            Case UiGlyph.Check
                                graphics.DrawLines(pen, {New PointF(4, 12), New PointF(10, 18), New PointF(21, 5)})
                            Case UiGlyph.Clock
                                graphics.DrawEllipse(pen, 2, 2, 20, 20) : graphics.DrawLines(pen, {New PointF(12, 6), New PointF(12, 12), New PointF(17, 15)})
                            Case UiGlyph.Folder
                                graphics.DrawLines(pen, {New PointF(2, 7), New PointF(2, 4), New PointF(9, 4), New PointF(12, 7), New PointF(22, 7), New PointF(20, 20), New PointF(2, 20), New PointF(2, 7)}) : graphics.DrawLine(pen, 2, 10, 21, 10)
                            Case UiGlyph.ExitDoor
                                graphics.DrawLines(pen, {New PointF(11, 3), New PointF(3, 3), New PointF(3, 21), New PointF(11, 21)}) : graphics.DrawLine(pen, 10, 12, 22, 12) : graphics.DrawLines(pen, {New PointF(17, 7), New PointF(22, 12), New PointF(17, 17)})
                        End Select
                    End Using
                End Using
            Finally
                ' Restoring here also undoes the anti-aliasing setting, so the caller's later
                ' drawing is not affected.
                graphics.Restore(state)
            End Try
        End Sub
    End Class
End Namespace
