' Provides shared input checks for the services, each either returning a trimmed value or throwing
' a UserFriendlyException with a Korean message built from the label.
Imports System.Globalization
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports RentalManager.Common

Public NotInheritable Class Validation
    ''' <summary>
    ''' The private constructor means the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Required(value As String, label As String, maximum As Integer) As String
        Dim text = OptionalText(value, label, maximum)
        ' Whitespace-only input trims to empty and is rejected here.
        If text.Length = 0 Then Throw New UserFriendlyException(label & "을(를) 입력하세요.")
        Return text
    End Function

    Public Shared Function OptionalText(value As String, label As String, maximum As Integer) As String
        Dim text = If(value, "").Trim()
        ' Length is measured after trimming, so "  abc  " passes a maximum of 3.
        If text.Length > maximum Then Throw New UserFriendlyException(label & "은(는) " & maximum.ToString() & "자 이내로 입력하세요.")
        Return text
    End Function

    Public Shared Sub Money(value As Long, label As String)
        If value < 0 OrElse value > 1000000000000L Then Throw New UserFriendlyException(label & "은(는) 0~1,000,000,000,000원 범위로 입력하세요.")
    End Sub

    Public Shared Function Login(value As String) As String
        Dim text = Required(value, "아이디", 40)
        ' Required already caps the length at 40 with its own message, so the pattern mostly
        ' enforces the character set and the 3-character minimum.
        If Not Regex.IsMatch(text, "\A[A-Za-z0-9_.-]{3,40}\z") Then Throw New UserFriendlyException("아이디는 영문, 숫자, 밑줄, 점, 하이픈을 사용하여 3~40자로 입력하세요.")
        Return text
    End Function

    Public Shared Sub Choice(value As String, label As String, ParamArray allowed As String())
        If Not allowed.Contains(value) Then Throw New UserFriendlyException(label & "을(를) 올바르게 선택하세요.")
    End Sub

    Public Shared Sub Email(value As String)
        If String.IsNullOrWhiteSpace(value) Then Return
        Try
            Dim parsed = New MailAddress(value)
            If parsed.Address <> value Then Throw New FormatException()
        Catch ex As FormatException
            Throw New UserFriendlyException("이메일 형식을 확인하세요.")
        End Try
    End Sub

    Public Shared Sub DateOnly(value As String)
        Dim parsed As Date
        If Not String.IsNullOrWhiteSpace(value) AndAlso Not Date.TryParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then _
            Throw New UserFriendlyException("구매일은 yyyy-MM-dd 형식으로 입력하세요. 예: 2026-10-02")
    End Sub
End Class
