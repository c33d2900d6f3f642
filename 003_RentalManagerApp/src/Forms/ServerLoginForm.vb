Imports System.Drawing.Drawing2D
Imports RentalManager.App.UI

Namespace Forms
''' <summary>로컬 클라이언트 서버에서 사용할 서버 계정 비밀번호를 입력받는 독립 창이다.</summary>
Partial Public NotInheritable Class ServerLoginForm
    Inherits EditFormBase

End Class
End Namespace
