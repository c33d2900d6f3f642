' Layout arithmetic shared by the card grid and the scene drawing: how many card columns fit, how
' large the equipment drawing is, and how wide guide text may be so it stops before that drawing.
Namespace UI
''' <summary>카드 폭 축소와 안내 문구의 장비 영역 침범을 방지하는 레이아웃 함수들.</summary>
Public NotInheritable Class LayoutMetrics
    Private Sub New()
    End Sub

    Public Shared Function ColumnCount(availableWidth As Integer, minimumWidth As Integer, gap As Integer, maximumColumns As Integer, itemCount As Integer) As Integer
        If minimumWidth <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(minimumWidth))
        End If
        If gap < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(gap))
        End If
        If maximumColumns < 1 Then
            Throw New ArgumentOutOfRangeException(NameOf(maximumColumns))
        End If
        If itemCount <= 0 Then Return 1
        ' The formula is (width + gap) \ (minimum + gap), because n cards need n widths but only n
        ' - 1 gaps. Example: 500, 156 and 12 give 512 \ 168 = 3. The result is then capped by
        ' maximumColumns and itemCount. Long arithmetic avoids overflow.
        Dim columns = Math.Max(1L, (Math.Max(0L, availableWidth) + gap) \ (CLng(minimumWidth) + gap))
        Return CInt(Math.Max(1L, Math.Min(Math.Min(columns, maximumColumns), itemCount)))
    End Function

    Public Shared Function EquipmentSize(width As Single, height As Single) As Single
        ' The drawing is 32% of the width or 72% of the height, whichever is smaller.
        Return Math.Max(0, Math.Min(width * 0.32F, height * 0.72F))
    End Function

    Public Shared Function GuideTextWidth(width As Integer, height As Integer, dpi As Integer) As Integer
        Dim factor = Math.Max(1, dpi) / 96.0F
        ' Applies the same 2 and 5 pixel inset that ScenePanel uses for its rectangle, so this
        ' size equals the drawn one. The text then ends 28 scaled pixels before the drawing's left
        ' edge.
        Dim equipment = EquipmentSize(Math.Max(0, width - 2), Math.Max(0, height - 5))
        Return Math.Max(1, CInt(Math.Floor(width - 1 - equipment - 42 * factor)))
    End Function
End Class
End Namespace
