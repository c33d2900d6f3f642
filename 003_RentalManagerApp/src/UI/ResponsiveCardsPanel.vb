' Lays child cards out in a grid of equal-width columns that fills the panel, then sizes its own
' height to the rows. The column count comes from LayoutMetrics.ColumnCount, using DPI-scaled
' minimum width and gap. Row height is CardHeight, or with MeasureContentHeight, the tallest
' top-docked auto-size child of any card. GetPreferredSize reports the same grid that OnLayout
' places. Card Layout events re-run layout when the content height changes. _arranging blocks the
' re-entry caused by setting bounds and Height.
Imports System.Runtime.InteropServices

Namespace UI
''' <summary>
''' 카드 묶음이 가용 폭을 결정적으로 채우도록 배치한다.
''' </summary>
Public NotInheritable Class ResponsiveCardsPanel
    Inherits Panel

    Public Property MinimumCardWidth As Integer = 156
    Public Property MaximumColumns As Integer = 6
    Public Property CardHeight As Integer = 126
    Public Property MeasureContentHeight As Boolean = False

    Private _Gap As Integer = 12
    ''' <summary>자동 칸 수 계산에 사용할 논리 간격입니다. 실제 배치는 현재 DPI로 확대됩니다.</summary>
    Public Property Gap As Integer
        Get
            Return _Gap
        End Get
        Set(value As Integer)
            _Gap = value
        End Set
    End Property

    ''' <summary>
    ''' True while OnLayout runs. Both OnLayout and CardContentLayoutChanged return early while it
    ''' is set.
    ''' </summary>
    Private _arranging As Boolean

    Public Sub New()
        DoubleBuffered = True
        Dock = DockStyle.Top
        Margin = Padding.Empty
        BackColor = Color.Transparent
    End Sub

    Private Function LayoutChildren() As Control()
        ' While the panel itself is hidden, children report Visible as False, so all of them are
        ' counted. Once shown, only visible cards take a cell.
        Return Controls.Cast(Of Control).Where(Function(child) child.Visible OrElse Not Visible).ToArray()
    End Function

    Private Function RequiredCardHeight(cardWidth As Integer) As Integer
        Dim requiredHeight = UiTheme.Scale(Me, CardHeight)
        If Not MeasureContentHeight Then Return requiredHeight
        For Each card As Control In LayoutChildren()
            For Each child As Control In card.Controls
                If child.AutoSize AndAlso child.Dock = DockStyle.Top Then
                    ' Each child is measured at the card's inner width with height 0 as no limit.
                    ' Card padding, child margin and 4 scaled pixels are added back. Only the
                    ' tallest single child counts; heights are not summed.
                    Dim preferred = child.GetPreferredSize(New Size(Math.Max(1, cardWidth - card.Padding.Horizontal - child.Margin.Horizontal), 0))
                    requiredHeight = Math.Max(requiredHeight, preferred.Height + card.Padding.Vertical + child.Margin.Vertical + UiTheme.Scale(Me, 4))
                End If
            Next
        Next
        Return requiredHeight
    End Function

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        Dim factor = DeviceDpi / 96.0R
        ' Proposed widths of 1 or less, or 100000 and more (unconstrained requests), fall back to
        ' the current width.
        Dim availableWidth = If(proposedSize.Width > 1 AndAlso proposedSize.Width < 100000, proposedSize.Width, Math.Max(1, Width))
        Dim gapPixels = CInt(Math.Round(Gap * factor))
        Dim cardCount = LayoutChildren().Length
        Dim columns = LayoutMetrics.ColumnCount(availableWidth, CInt(Math.Round(MinimumCardWidth * factor)), gapPixels, MaximumColumns, cardCount)
        ' Ceiling division, for example 7 cards in 3 columns gives 3 rows.
        Dim rows = CInt((CLng(cardCount) + columns - 1) \ columns)
        Dim cardWidth = Math.Max(1, (availableWidth - (columns - 1) * gapPixels) \ columns)
        Return New Size(availableWidth, rows * RequiredCardHeight(cardWidth) + Math.Max(0, rows - 1) * gapPixels)
    End Function

    Protected Overrides Sub OnLayout(e As LayoutEventArgs)
        If _arranging OrElse Width <= 0 Then Return
        _arranging = True
        Try
            MyBase.OnLayout(e)
            Dim children = LayoutChildren()
            Dim gapPixels = UiTheme.Scale(Me, Gap)
            Dim columns = LayoutMetrics.ColumnCount(ClientSize.Width, UiTheme.Scale(Me, MinimumCardWidth), gapPixels, MaximumColumns, children.Length)
            Dim usableWidth = Math.Max(1, ClientSize.Width - (columns - 1) * gapPixels)
            Dim rowHeight = RequiredCardHeight(Math.Max(1, usableWidth \ columns))

            For index = 0 To children.Length - 1
                Dim column = index Mod columns
                Dim row = index \ columns
                ' Edges are taken from the gap-free width, so rounding leftovers spread over the
                ' columns. Example: client width 500 with 3 columns and gap 12 gives usable 476
                ' and edges 0, 158, 317, 476. That makes cells 0-158, 170-329 and 341-500.
                Dim cellLeft = CInt(Math.Floor(CDbl(column) * usableWidth / columns)) + column * gapPixels
                Dim cellRight = CInt(Math.Floor(CDbl(column + 1) * usableWidth / columns)) + column * gapPixels
                children(index).SetBounds(cellLeft, row * (rowHeight + gapPixels), Math.Max(1, cellRight - cellLeft), rowHeight)
            Next

            Dim rows = CInt((CLng(children.Length) + columns - 1) \ columns)
            Dim desiredHeight = rows * rowHeight + Math.Max(0, rows - 1) * gapPixels
            ' Changing Height raises another layout, which _arranging turns away.
            If Height <> desiredHeight Then Height = desiredHeight
        Finally
            _arranging = False
        End Try
    End Sub

    Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
        MyBase.OnControlAdded(e)
        ' Card content changes can alter the needed row height. The handler is removed again in
        ' OnControlRemoved.
        AddHandler e.Control.Layout, AddressOf CardContentLayoutChanged
    End Sub

    Protected Overrides Sub OnControlRemoved(e As ControlEventArgs)
        RemoveHandler e.Control.Layout, AddressOf CardContentLayoutChanged
        MyBase.OnControlRemoved(e)
    End Sub

    Private Sub CardContentLayoutChanged(sender As Object, e As LayoutEventArgs)
        If Not MeasureContentHeight OrElse _arranging OrElse IsDisposed OrElse Disposing Then Return
        ' A new layout only happens when the preferred height differs from the current one, which
        ' stops repeated passes. The parent is told that the preferred size changed so it can move
        ' its other controls.
        Dim preferred = GetPreferredSize(ClientSize)
        If Height <> preferred.Height Then
            PerformLayout()
            If Parent IsNot Nothing Then Parent.PerformLayout(Me, "PreferredSize")
        End If
    End Sub

    Protected Overrides Sub OnDpiChangedAfterParent(e As EventArgs)
        MyBase.OnDpiChangedAfterParent(e)
        ' A DPI change alters every scaled width, gap and height, so both this panel and its
        ' parent are laid out again.
        PerformLayout()
        If Parent IsNot Nothing Then Parent.PerformLayout()
    End Sub
End Class
End Namespace
