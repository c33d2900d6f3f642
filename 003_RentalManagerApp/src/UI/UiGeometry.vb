' Drawing helpers: rounded-rectangle paths, linear colour blending, and the fill colour a
' custom-painted button needs so it matches the nearest opaque container above it.
Imports System.Drawing.Drawing2D

Namespace UI
''' <summary>둥근 사각형 경로와 색 혼합, 버튼 배경색 계산을 제공한다.</summary>
Public NotInheritable Class UiGeometry
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The caller owns the returned path and must dispose it, as ScenePanel does with Using. An
    ''' empty rectangle yields an empty path. The corner diameter is clamped to the shorter side, so
    ''' the arcs never overlap. Below 1 pixel a plain rectangle is used. The corners run clockwise
    ''' from top-left.
    ''' </summary>
    Public Shared Function Rounded(rect As RectangleF, radius As Single) As GraphicsPath
        Dim path = New GraphicsPath()
        If rect.Width <= 0 OrElse rect.Height <= 0 Then Return path
        Dim diameter = Math.Max(0.0F, Math.Min(radius * 2, Math.Min(rect.Width, rect.Height)))
        If diameter < 1 Then
            path.AddRectangle(rect)
        Else
            path.AddArc(rect.Left, rect.Top, diameter, diameter, 180.0F, 90.0F)
            path.AddArc(rect.Right - diameter, rect.Top, diameter, diameter, 270.0F, 90.0F)
            path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0.0F, 90.0F)
            path.AddArc(rect.Left, rect.Bottom - diameter, diameter, diameter, 90.0F, 90.0F)
            path.CloseFigure()
        End If
        Return path
    End Function

    Public Shared Function Mix(first As Color, second As Color, amount As Single) As Color
        ' NaN would pass through Math.Max and Math.Min unchanged, so it is rejected here. Any
        ' other amount is clamped to the range 0..1.
        If Single.IsNaN(amount) Then
            Throw New ArgumentOutOfRangeException(NameOf(amount))
        End If
        Dim fraction = Math.Max(0.0R, Math.Min(1.0R, CDbl(amount)))
        ' The result is always fully opaque, because alpha from either input is ignored.
        Return Color.FromArgb(BlendChannel(first.R, second.R, fraction), BlendChannel(first.G, second.G, fraction), BlendChannel(first.B, second.B, fraction))
    End Function

    Private Shared Function BlendChannel(firstValue As Byte, secondValue As Byte, fraction As Double) As Integer
        Dim difference = CInt(secondValue) - firstValue
        ' Example: 100 to 200 at 0.25 gives 125. CInt rounds halves to even.
        Dim blended = firstValue + difference * fraction
        Return Math.Max(0, Math.Min(255, CInt(blended)))
    End Function

    Public Shared Function ButtonBackgroundColor(buttonValue As Control) As Color
        If buttonValue Is Nothing Then
            Throw New ArgumentNullException(NameOf(buttonValue))
        End If
        ' The search starts at the parent, not the button itself. A SurfacePanel's opaque
        ' SurfaceColor wins over its BackColor. The first fully opaque colour going up is
        ' returned, and if none is found the result is UiTheme.Canvas.
        Dim current As Control = buttonValue.Parent
        Do While current IsNot Nothing
            Dim surface = TryCast(current, SurfacePanel)
            If surface IsNot Nothing AndAlso surface.SurfaceColor.A = 255 Then
                Return surface.SurfaceColor
            End If
            If current.BackColor.A = 255 Then
                Return current.BackColor
            End If
            current = current.Parent
        Loop
        Return UiTheme.Canvas
    End Function

    Public Shared Sub PaintButtonBackground(buttonValue As Control, graphics As Graphics)
        Using brush As New SolidBrush(ButtonBackgroundColor(buttonValue))
            graphics.FillRectangle(brush, buttonValue.ClientRectangle)
        End Using
    End Sub
End Class
End Namespace
