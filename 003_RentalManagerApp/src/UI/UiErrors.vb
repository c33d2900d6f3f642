' Turns exceptions into the text of a warning dialog for the WinForms UI. Message picks that text
' and, when a shared Logger is assigned, logs unexpected errors through it. Show puts the text in
' a modal box owned by the given window.
Imports System.Windows.Forms
Imports RentalManager.Common

Namespace UI
    Public NotInheritable Class UiErrors
        Private Sub New()
        End Sub

        Public Shared Property Reauthenticate As Func(Of IWin32Window, Boolean)

        Public Shared Property Logger As AppLogger

        Public Shared Function Message(errorValue As Exception) As String
            ' Exceptions already meant for users are returned as they are and are never logged.
            If TypeOf errorValue Is UserFriendlyException Then Return errorValue.Message
            If Logger IsNot Nothing Then Logger.WriteError("UI", errorValue)
            Dim current As Exception = errorValue
            ' Walks the whole InnerException chain, so a wrapped overflow or native-library load
            ' failure is still recognised; the first match from the outermost exception wins.
            Do While current IsNot Nothing
                If TypeOf current Is OverflowException Then Return "숫자 계산 또는 화면 표시 중 오류가 발생했습니다." & Environment.NewLine & "이 오류만으로 DB 손상이나 저장 공간 부족을 뜻하지는 않습니다." & Environment.NewLine & "데이터를 삭제하거나 초기화하지 말고, 최신 수정본과 오류 로그를 확인하세요."
                If TypeOf current Is DllNotFoundException OrElse TypeOf current Is BadImageFormatException Then Return "SQLite 실행 파일을 불러오지 못했습니다. NuGet 패키지 복원 후 x64로 다시 빌드하고, 실행 폴더의 e_sqlite3.dll을 확인하세요."
                current = current.InnerException
            Loop
            Return "작업을 완료하지 못했습니다. 데이터는 임의로 초기화하지 않았습니다." & Environment.NewLine &
                "저장 공간, 폴더 권한 및 로그를 확인하세요." & Environment.NewLine & errorValue.Message
        End Function

        Public Shared Sub Show(owner As IWin32Window, errorValue As Exception)
            MessageBox.Show(owner, Message(errorValue), "처리 오류",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Sub
    End Class
End Namespace
