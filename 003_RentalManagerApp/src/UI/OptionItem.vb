' Pairs a combo box key with its caption; ToString returns the caption, so the list shows that
' text.
Namespace UI
''' <summary>콤보박스에 키와 사용자 표시 값을 함께 보관한다.</summary>
Public NotInheritable Class OptionItem
    Public Sub New(key As String, caption As String)
        Me.Key = key
        Me.Caption = caption
    End Sub

    Public Property [Key] As String
    Public Property Caption As String
    Public Overrides Function ToString() As String
        Return Caption
    End Function
End Class
End Namespace
