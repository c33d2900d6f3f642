Imports System.Drawing.Drawing2D

Namespace UI
''' <summary>
''' A rounded surface in SurfaceColor with an Outline and an optional soft Shadow, painted over the
''' colour of its parent. CornerRadius is in logical pixels.
''' </summary>
Public Class SurfacePanel
    Inherits Panel

    Private _surfaceColor As Color = Color.White
    ''' <summary>
    ''' A light blue-grey, used as the outline unless a subclass's OutlineColor picks another.
    ''' </summary>
    Private _outline As Color = Color.FromArgb(225, 234, 246)
    Private _shadow As Boolean = True
    Private _cornerRadius As Integer = 16
    ''' <summary>
    ''' The value callers asked for; MyBase.AutoScroll holds the applied one, which under Mono can
    ''' be False while this is True.
    ''' </summary>
    Private _autoScroll As Boolean
    ''' <summary>
    ''' Checked once per process: only the Mono runtime has a type named Mono.Runtime.
    ''' </summary>
    Private Shared ReadOnly OnMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    Public Sub New()
        ' UserPaint with AllPaintingInWmPaint leaves all drawing to OnPaintBackground, and
        ' ResizeRedraw repaints on every size change, since the rounded shape follows width and
        ' height.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
    End Sub

    Public Property SurfaceColor As Color
        Get
            Return _surfaceColor
        End Get
        Set(value As Color)
            ' Each setter invalidates, so the change appears on the next paint without a caller
            ' refreshing.
            _surfaceColor = value : Invalidate()
        End Set
    End Property

    Public Property Outline As Color
        Get
            Return _outline
        End Get
        Set(value As Color)
            _outline = value : Invalidate()
        End Set
    End Property

    Public Property Shadow As Boolean
        Get
            Return _shadow
        End Get
        Set(value As Boolean)
            _shadow = value : Invalidate()
        End Set
    End Property

    Public Property CornerRadius As Integer
        Get
            Return _cornerRadius
        End Get
        Set(value As Integer)
            _cornerRadius = value : Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The paint reads the outline through this hook, so InputSurface can show error or focus
    ''' colours without changing Outline.
    ''' </summary>
    Protected Overridable Function OutlineColor() As Color
        Return _outline
    End Function

    ''' <summary>
    ''' Mono's scroll bars throw (ArgumentOutOfRangeException from ScrollableControl.Recalculate)
    ''' while a scrolling surface has no room inside its padding, as the management pages'
    ''' selection preview in its collapsed column. Under Mono a surface scrolls only while it has
    ''' that room.
    ''' </summary>
    Public Overrides Property AutoScroll As Boolean
        Get
            ' Gives the applied state, so under Mono it can read False right after being set to
            ' True.
            Return MyBase.AutoScroll
        End Get
        Set(value As Boolean)
            _autoScroll = value
            ApplyAutoScroll()
        End Set
    End Property

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        ' Runs before the base handler, so the scroll setting already matches the new size when
        ' SizeChanged is raised; a surface that grows past its padding starts scrolling again.
        ApplyAutoScroll()
        MyBase.OnSizeChanged(e)
    End Sub

    Private Sub ApplyAutoScroll()
        ' Off Mono this is just the requested value. Under Mono, with padding 12 on each side and
        ' a 17-pixel scroll bar, the width must exceed 41; at 41 or less scrolling stays off.
        Dim scrolls = _autoScroll AndAlso (Not OnMono OrElse
            (Width > Padding.Horizontal + SystemInformation.VerticalScrollBarWidth AndAlso Height > Padding.Vertical + SystemInformation.HorizontalScrollBarHeight))
        ' Assigned only on a change, so repeated resizes do not reassign the base property.
        If MyBase.AutoScroll <> scrolls Then MyBase.AutoScroll = scrolls
    End Sub

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        ' Drawn before the size check, so even a surface too small for its shape still gets its
        ' background.
        UiGeometry.PaintButtonBackground(Me, e.Graphics)
        ' Below 4 pixels the shadow rectangle, 4 pixels shorter than the control, would have no
        ' height.
        If Width < 4 OrElse Height < 4 Then Return
        Dim state = e.Graphics.Save()
        Try
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            Dim radius = UiTheme.Scale(Me, _cornerRadius)
            ' The shadow sits two pixels lower, inside the four-pixel strip the surface leaves free.
            If _shadow Then
                ' For a control 100 pixels high, the shadow spans rows 3 to 99 and the surface
                ' rows 0.5 to 96.5, so about 2.5 pixels of shadow show below.
                Using path = UiGeometry.Rounded(New RectangleF(1, 3, Width - 2, Height - 4), radius), brush As New SolidBrush(Color.FromArgb(18, 38, 62, 110))
                    e.Graphics.FillPath(brush, path)
                End Using
            End If
            ' The half-pixel offsets put the one-pixel pen's centre on pixel centres, so the
            ' outline stays inside the control's bounds.
            Using path = UiGeometry.Rounded(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - If(_shadow, 4, 1.5F)), radius),
                  brush As New SolidBrush(_surfaceColor), pen As New Pen(OutlineColor())
                e.Graphics.FillPath(brush, path)
                e.Graphics.DrawPath(pen, path)
            End Using
        Finally
            ' Restored even if drawing throws, so the antialiasing set here does not carry into
            ' later painting on this Graphics.
            e.Graphics.Restore(state)
        End Try
    End Sub
End Class

''' <summary>
''' The rounded frame around an input and an optional trailing button. The outline turns red with
''' HasError and blue while the input has focus.
''' </summary>
Public Class InputSurface
    Inherits SurfacePanel

    Private _hasError As Boolean

    Public Sub New()
        Shadow = False
        CornerRadius = 10
        Height = 46
        ' A height of 46 less 11 above and 9 below leaves 26 pixels for the docked input.
        Padding = New Padding(12, 11, 12, 9)
    End Sub

    Public Property HasError As Boolean
        Get
            Return _hasError
        End Get
        Set(value As Boolean)
            _hasError = value : Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The width, in logical pixels, this surface asks for in a flowing layout; 0 leaves it as set.
    ''' </summary>
    Public Property LogicalPreferredWidth As Integer

    Public Sub SetContent(input As Control, trailing As Control)
        ' Clearing lets SetContent be called again with new controls; the removed ones are not
        ' disposed here.
        Controls.Clear()
        input.Dock = DockStyle.Fill
        ' Docking runs from the last control added to the first, so the trailing button takes the
        ' right edge and the input fills the rest.
        Controls.Add(input)
        If trailing IsNot Nothing Then
            trailing.Dock = DockStyle.Right
            Controls.Add(trailing)
        End If
        ' The outline colour depends on focus, so entering and leaving the input must repaint the
        ' frame.
        AddHandler input.Enter, Sub() Invalidate()
        AddHandler input.Leave, Sub() Invalidate()
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)
        ' Controls(0) is the input, added first, so a click on the frame's padding moves focus
        ' into it.
        If Controls.Count > 0 Then Controls(0).Focus()
    End Sub

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        If LogicalPreferredWidth <= 0 Then Return MyBase.GetPreferredSize(proposedSize)
        ' The logical width is scaled for this control and the current height is kept.
        Return New Size(UiTheme.Scale(Me, LogicalPreferredWidth), Height)
    End Function

    Protected Overrides Function OutlineColor() As Color
        ' An error outranks focus, and focus outranks the plain Outline.
        Return If(_hasError, UiTheme.Danger, If(ContainsFocus, UiTheme.Accent, Outline))
    End Function
End Class

''' <summary>
''' A flat rounded button with an optional glyph before its caption. WrapCaption lets a long
''' caption wrap onto more lines at the width it is given.
''' </summary>
Public Class SoftButton
    Inherits Button

    Private _glyph As UiGlyph
    Private _showOutline As Boolean = True
    Private _wrapCaption As Boolean
    ''' <summary>
    ''' Protected so subclasses' FaceColor can tint on hover.
    ''' </summary>
    Protected Hovered As Boolean

    Public Sub New()
        ' SupportsTransparentBackColor allows a BackColor with alpha below 255, which FaceColor
        ' handles separately.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True)
        FlatStyle = FlatStyle.Flat
        FlatAppearance.BorderSize = 0
        UseVisualStyleBackColor = False
        Padding = New Padding(12, 4, 12, 4)
    End Sub

    Public Property Glyph As UiGlyph
        Get
            Return _glyph
        End Get
        Set(value As UiGlyph)
            _glyph = value : Invalidate()
        End Set
    End Property

    Public Property ShowOutline As Boolean
        Get
            Return _showOutline
        End Get
        Set(value As Boolean)
            _showOutline = value : Invalidate()
        End Set
    End Property

    Public Property WrapCaption As Boolean
        Get
            Return _wrapCaption
        End Get
        Set(value As Boolean)
            _wrapCaption = value : Invalidate()
        End Set
    End Property

    Protected Overridable Function FaceColor() As Color
        ' A translucent BackColor is never painted itself; the face takes ButtonBackgroundColor
        ' and gets no hover tint.
        If BackColor.A < 255 Then Return UiGeometry.ButtonBackgroundColor(Me)
        Return If(Hovered AndAlso Enabled, UiGeometry.Mix(BackColor, UiTheme.Accent, 0.08F), BackColor)
    End Function

    Protected Overridable Function InkColor() As Color
        Return If(Enabled, ForeColor, UiTheme.Muted)
    End Function

    Private Function GlyphSize() As Integer
        ' 18 logical pixels, scaled; no glyph gives 0, so neither the measure nor the paint leaves
        ' room for one.
        Return If(_glyph = UiGlyph.None, 0, UiTheme.Scale(Me, 18))
    End Function

    Private Function TextFlags() As TextFormatFlags
        ' NoPrefix shows an ampersand as itself instead of marking a mnemonic; the Preserve flags
        ' keep the clip and translation of the Graphics.
        Dim flags = TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter Or TextFormatFlags.PreserveGraphicsClipping Or TextFormatFlags.PreserveGraphicsTranslateTransform
        ' A wrapping caption breaks at words; otherwise it stays on one line and ends in an
        ' ellipsis when cut.
        flags = flags Or If(_wrapCaption, TextFormatFlags.WordBreak, TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis)
        Select Case TextAlign
            Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft : Return flags
            Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight : Return flags Or TextFormatFlags.Right
            ' The three centre alignments and any other value centre the caption.
            Case Else : Return flags Or TextFormatFlags.HorizontalCenter
        End Select
    End Function

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        Dim glyphWidth = If(_glyph = UiGlyph.None, 0, GlyphSize() + UiTheme.Scale(Me, 7))
        Dim text As Size
        ' A proposed width of 1 or less, or of 100000 or more, is treated as no real limit, and
        ' the caption is measured on one line.
        If _wrapCaption AndAlso proposedSize.Width > 1 AndAlso proposedSize.Width < 100000 Then
            ' E.g. 200 proposed less 24 of padding and a 25-pixel glyph with its gap, at unit
            ' scale, leaves 151 for the text.
            text = UiText.MeasureWrapped(Me, Me.Text, Font, proposedSize.Width - Padding.Horizontal - glyphWidth)
        Else
            text = UiText.MeasureSingleLine(Me, Me.Text, Font)
        End If
        ' At unit scale a 60 by 17 caption with no glyph and padding 12, 4, 12, 4 gives 88 by 33.
        Dim result = New Size(text.Width + glyphWidth + Padding.Horizontal + UiTheme.Scale(Me, 4), Math.Max(text.Height, GlyphSize()) + Padding.Vertical + UiTheme.Scale(Me, 8))
        ' A wrapping button takes the full proposed width, so only its height follows the caption.
        If _wrapCaption AndAlso proposedSize.Width > 1 AndAlso proposedSize.Width < 100000 Then result.Width = proposedSize.Width
        ' MinimumSize is a floor, e.g. 140 by 42 for a NavigationButton.
        Return New Size(Math.Max(result.Width, MinimumSize.Width), Math.Max(result.Height, MinimumSize.Height))
    End Function

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        ' Hovered is set before the base raises MouseEnter, so handlers see the new state, and
        ' Invalidate repaints the tint.
        Hovered = True : MyBase.OnMouseEnter(e) : Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        Hovered = False : MyBase.OnMouseLeave(e) : Invalidate()
    End Sub

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        UiGeometry.PaintButtonBackground(Me, e.Graphics)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' The background is painted again here, so the face is always drawn over a fresh
        ' background.
        UiGeometry.PaintButtonBackground(Me, e.Graphics)
        If Width < 4 OrElse Height < 4 Then Return
        Dim state = e.Graphics.Save()
        Try
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            Using path = UiGeometry.Rounded(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F), UiTheme.Scale(Me, 10)), brush As New SolidBrush(FaceColor())
                e.Graphics.FillPath(brush, path)
                ' A button without an outline still gets a frame while focused; it is
                ' accent-coloured only when focus cues are shown.
                If _showOutline OrElse Focused Then
                    Using pen As New Pen(If(Focused AndAlso ShowFocusCues, UiTheme.Accent, Color.FromArgb(214, 224, 238)))
                        e.Graphics.DrawPath(pen, path)
                    End Using
                End If
            End Using
            ' Kept at least 1 by 1, so a button smaller than its padding still gets a valid text
            ' rectangle.
            Dim content = New Rectangle(Padding.Left, Padding.Top, Math.Max(1, Width - Padding.Horizontal), Math.Max(1, Height - Padding.Vertical))
            Dim flags = TextFlags()
            Dim glyphSize = Me.GlyphSize()
            If glyphSize > 0 Then
                Dim gap = UiTheme.Scale(Me, 7)
                Dim textWidth = UiText.MeasureSingleLine(Me, Me.Text, Font).Width
                ' A centred caption keeps the glyph next to it; otherwise the glyph starts the row.
                Dim left = If((flags And TextFormatFlags.HorizontalCenter) <> 0 AndAlso Not _wrapCaption,
                              content.Left + Math.Max(0, (content.Width - textWidth - glyphSize - gap) \ 2), content.Left)
                UiIcons.Draw(e.Graphics, _glyph, New RectangleF(left, content.Top + (content.Height - glyphSize) / 2.0F, glyphSize, glyphSize), InkColor())
                content = New Rectangle(left + glyphSize + gap, content.Top, Math.Max(1, content.Right - left - glyphSize - gap), content.Height)
                ' The text rectangle now begins right after the glyph, which already carries the
                ' centring, so centring again would push the caption away from it.
                flags = flags And Not TextFormatFlags.HorizontalCenter
            End If
            TextRenderer.DrawText(e.Graphics, Me.Text, Font, content, InkColor(), flags)
        Finally
            e.Graphics.Restore(state)
        End Try
    End Sub
End Class

''' <summary>
''' A sidebar entry: glyph and caption on the left, tinted while IsSelected.
''' </summary>
Public NotInheritable Class NavigationButton
    Inherits SoftButton

    Private _isSelected As Boolean

    Public Sub New()
        ShowOutline = False
        TextAlign = ContentAlignment.MiddleLeft
        BackColor = Color.White
        ForeColor = UiTheme.Ink
        ' Acts as a floor in GetPreferredSize, so a short caption still gets a full-height row.
        MinimumSize = New Size(140, 42)
        Height = 42
        Margin = New Padding(0, 1, 0, 1)
        Cursor = Cursors.Hand
    End Sub

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            _isSelected = value
            ' Derived from the current Font, so family and size are kept and only the weight
            ' changes.
            Font = New Font(Font, If(value, FontStyle.Bold, FontStyle.Regular))
            ' Only the selected entry carries an accessible description; the others clear it.
            AccessibleDescription = If(value, "현재 화면", "")
            Invalidate()
        End Set
    End Property

    Protected Overrides Function FaceColor() As Color
        ' Selection outranks hover, so the selected entry keeps its tint under the pointer.
        Return If(_isSelected, UiTheme.AccentSoft, If(Hovered AndAlso Enabled, UiTheme.Canvas, Color.White))
    End Function

    Protected Overrides Function InkColor() As Color
        Return If(Not Enabled, UiTheme.Muted, If(_isSelected, UiTheme.Accent, UiTheme.Ink))
    End Function
End Class

''' <summary>
''' A glyph on a rounded tile tinted from AccentColor.
''' </summary>
Public NotInheritable Class IconBadge
    Inherits Control

    Private _glyph As UiGlyph
    Private _accentColor As Color = UiTheme.Accent

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        Size = New Size(44, 44)
        ' A decorative badge, so it takes no place in the tab order.
        TabStop = False
    End Sub

    Public Property Glyph As UiGlyph
        Get
            Return _glyph
        End Get
        Set(value As UiGlyph)
            _glyph = value : Invalidate()
        End Set
    End Property

    Public Property AccentColor As Color
        Get
            Return _accentColor
        End Get
        Set(value As Color)
            _accentColor = value : Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        UiGeometry.PaintButtonBackground(Me, e.Graphics)
        ' One less than the smaller side, so the square tile fits either dimension with room for
        ' its antialiased edge.
        Dim side = Math.Min(Width, Height) - 1
        If side < 4 Then Return
        Dim state = e.Graphics.Save()
        Try
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            ' For a 44-pixel badge, side 43 gives a corner radius of about 12; the tile is the
            ' accent mixed toward white with weight 0.86.
            Using path = UiGeometry.Rounded(New RectangleF(0, 0, side, side), side * 0.28F), brush As New SolidBrush(UiGeometry.Mix(_accentColor, Color.White, 0.86F))
                e.Graphics.FillPath(brush, path)
            End Using
            ' The glyph box starts at 22 percent and spans 56, leaving equal margins, so the glyph
            ' is centred on the tile.
            UiIcons.Draw(e.Graphics, _glyph, New RectangleF(side * 0.22F, side * 0.22F, side * 0.56F, side * 0.56F), _accentColor)
        Finally
            e.Graphics.Restore(state)
        End Try
    End Sub
End Class

''' <summary>
''' A double-buffered grid, so scrolling and the painted status badges do not flicker.
''' </summary>
Public NotInheritable Class SmoothDataGridView
    Inherits DataGridView

    Public Sub New()
        ' DoubleBuffered is protected on Control, so only a subclass can switch it on.
        DoubleBuffered = True
    End Sub
End Class
End Namespace
