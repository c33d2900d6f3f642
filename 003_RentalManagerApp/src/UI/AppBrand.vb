' Builds branding images from a single embedded icon resource: either a window Icon or a logo
' PictureBox. Each call opens its own resource stream and throws InvalidOperationException when
' the resource is missing.
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

Namespace UI
Public NotInheritable Class AppBrand
    Private Sub New()
    End Sub

    Public Shared Function CreateIcon() As Icon
        Using stream = GetType(AppBrand).Assembly.GetManifestResourceStream(ResourceId)
            If stream Is Nothing Then Throw New InvalidOperationException("프로그램 아이콘 리소스가 없습니다. 전체 프로젝트를 다시 빌드하세요.")
            Using source As New Icon(stream)
                ' Returns a clone because source and its stream are disposed when the Using blocks
                ' end.
                Return CType(source.Clone(), Icon)
            End Using
        End Using
    End Function

    Public Shared Function CreateLogo(sizeValue As Integer) As PictureBox
        Dim bitmap As Bitmap
        Using stream = GetType(AppBrand).Assembly.GetManifestResourceStream(ResourceId)
            If stream Is Nothing Then Throw New InvalidOperationException("프로그램 아이콘 리소스가 없습니다.")
            ' Asks for the 256×256 frame so the Zoom mode below scales down from a large image.
            Using source As New Icon(stream, New Size(256, 256))
                bitmap = source.ToBitmap()
            End Using
        End Using
        Dim logo As New PictureBox() With {.Size = New Size(sizeValue, sizeValue), .SizeMode = PictureBoxSizeMode.Zoom,
                                           .Image = bitmap, .BackColor = Color.Transparent, .AccessibleName = "통합 렌탈 관리 PRO", .TabStop = False}
        ' The bitmap is tied to the logo's lifetime so it is freed when the PictureBox is
        ' disposed.
        AddHandler logo.Disposed, Sub() bitmap.Dispose()
        Return logo
    End Function

    Private Const ResourceId As String = "RentalManager.App.Assets.rental_pro.ico"
End Class
End Namespace
