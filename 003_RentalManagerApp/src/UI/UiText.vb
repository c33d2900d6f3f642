' Provides text measurement helpers and two text controls. UiText measures single-line or wrapped
' text, using the owner control's graphics when it has a live handle. WrappingLabel is an
' auto-sized label whose height follows its wrapped text at the width it gets, taken from the
' proposed size, the parent's table columns or the parent's client width. CueTextBox stores its
' cue string and sends it to the native control whenever a handle exists, so Cue can be set before
' or after creation.
Imports System.Drawing
Imports System.Windows.Forms

Namespace UI
Public NotInheritable Class UiText
    Private Sub New()
    End Sub

    Public Shared Function MeasureSingleLine(owner As Control, value As String, fontValue As Font) As Size
        ' Integer.MaxValue in both directions means the text is never constrained, so the result
        ' is its natural one-line size.
        Return Measure(owner, value, fontValue, New Size(Integer.MaxValue, Integer.MaxValue),
                       TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine)
    End Function

    Public Shared Function MeasureWrapped(owner As Control, value As String, fontValue As Font, width As Integer) As Size
        ' Width is at least 1 so the word break always has a positive limit; height is unbounded
        ' so all lines are counted.
        Return Measure(owner, value, fontValue, New Size(Math.Max(1, width), Integer.MaxValue),
                       TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak)
    End Function

    Private Shared Function Measure(owner As Control, value As String, fontValue As Font, area As Size, flags As TextFormatFlags) As Size
        ' A null font gives Size.Empty. Null or empty text is measured as one space, so the result
        ' is still one line tall instead of zero.
        If fontValue Is Nothing Then Return Size.Empty
        Dim text = If(String.IsNullOrEmpty(value), " ", value)
        ' Measures with the owner's own graphics only when it has a live, undisposed handle;
        ' otherwise it uses the device-independent overload.
        If owner IsNot Nothing AndAlso owner.IsHandleCreated AndAlso Not owner.IsDisposed Then
            Using graphics = owner.CreateGraphics()
                Return TextRenderer.MeasureText(graphics, text, fontValue, area, flags)
            End Using
        End If
        Return TextRenderer.MeasureText(text, fontValue, area, flags)
    End Function
End Class

Public NotInheritable Class WrappingLabel
    Inherits Label

    ''' <summary>
    ''' Prevents re-entry while SetBoundsCore calls GetPreferredSize, which could lead back into
    ''' SetBoundsCore during layout.
    ''' </summary>
    Private _updating As Boolean

    Public Sub New()
        AutoSize = True
        AutoEllipsis = False
        Me.UseMnemonic = False
        Me.Dock = DockStyle.Top
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

    Private Function AvailableWidth(proposedWidth As Integer) As Integer
        ' Proposed widths of 0, 1 or 100000 and above are treated as unconstrained and replaced by
        ' a width worked out from the parent.
        If proposedWidth > 1 AndAlso proposedWidth < 100000 Then Return proposedWidth
        If Parent IsNot Nothing Then
            Dim available = Parent.ClientSize.Width - Parent.Padding.Horizontal - Margin.Horizontal
            Dim table = TryCast(Parent, TableLayoutPanel)
            If table IsNot Nothing Then
                Dim position = table.GetPositionFromControl(Me)
                Dim widths = table.GetColumnWidths()
                If position.Column >= 0 AndAlso position.Column < widths.Length Then
                    available = 0
                    ' Adds the widths of every column the label spans, capped at the last column.
                    ' Example: column 1 with span 2 and widths {100, 200, 150} gives 350 minus the
                    ' margin.
                    For column = position.Column To Math.Min(widths.Length - 1, position.Column + table.GetColumnSpan(Me) - 1)
                        available += widths(column)
                    Next
                    available -= Margin.Horizontal
                End If
            End If
            ' If 40 scaled pixels or less remain, or there is no parent, 560 scaled pixels is used
            ' instead.
            If available > UiTheme.Scale(Me, 40) Then Return available
        End If
        Return UiTheme.Scale(Me, 560)
    End Function

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        Dim available = AvailableWidth(proposedSize.Width)
        If MaximumSize.Width > 0 Then available = Math.Min(available, MaximumSize.Width)
        ' Wraps within the width minus padding. The height is at least one font line, plus padding
        ' and 2 scaled pixels.
        Dim measured = UiText.MeasureWrapped(Me, Me.Text, Me.Font, Math.Max(1, available - Padding.Horizontal))
        Return New Size(Math.Max(1, available), Math.Max(Me.Font.Height, measured.Height) + Padding.Vertical + UiTheme.Scale(Me, 2))
    End Function

    Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, width As Integer, height As Integer, specified As BoundsSpecified)
        ' With AutoSize on and a usable width, the height passed in is replaced by the height the
        ' text needs at that width.
        If AutoSize AndAlso width > 1 AndAlso Not _updating Then
            _updating = True
            Try : height = GetPreferredSize(New Size(width, 0)).Height : Finally : _updating = False : End Try
        End If
        MyBase.SetBoundsCore(x, y, width, height, specified)
    End Sub

    Protected Overrides Sub OnDpiChangedAfterParent(e As EventArgs)
        MyBase.OnDpiChangedAfterParent(e)
        ' A DPI change alters the scaled sizes and the wrapped height, so the parent is asked to
        ' lay out again.
        If Parent IsNot Nothing Then Parent.PerformLayout(Me, "PreferredSize")
    End Sub
End Class

Public NotInheritable Class CueTextBox
    Inherits TextBox

    Private _cue As String = ""

    Public Property Cue As String
        Get
            Return _cue
        End Get
        Set(ByVal value As String)
            ' Null is stored as an empty string.
            _cue = If(value, "")
            ApplyCue()
        End Set
    End Property

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' Sends a cue that was assigned before the handle existed.
        ApplyCue()
    End Sub

    Private Sub ApplyCue()
        ' Sends nothing until a handle exists and only on the Win32NT platform; OnHandleCreated
        ' sends it again later.
        If Me.IsHandleCreated AndAlso Environment.OSVersion.Platform = PlatformID.Win32NT Then
            SendMessage(Me.Handle, 5377, New IntPtr(1), _cue)
        End If
    End Sub

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Private Shared Function SendMessage(windowHandle As IntPtr, message As Integer, wParam As IntPtr, text As String) As IntPtr
    End Function
End Class
End Namespace
