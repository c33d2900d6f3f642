Imports RentalManager.Core.Licensing

Namespace Licensing
''' <summary>
''' Holds the license-server connection settings. ValidatedBaseUri checks them in order and throws
''' ServerApiException at the first invalid one.
''' </summary>
Public NotInheritable Class ServerAuthOptions
    Public Property BaseUrl As String = "https://license-server.example/api/"
    Public Property ProgramId As Integer
    Public Property TimeoutSeconds As Integer = 15

    Public Function ValidatedBaseUri() As Uri
        Dim parsed As Uri = Nothing
        ' Only a plain HTTPS address passes: any user info, query or fragment is rejected.
        If Not Uri.TryCreate(BaseUrl, UriKind.Absolute, parsed) OrElse parsed.Scheme <> Uri.UriSchemeHttps OrElse parsed.UserInfo <> "" OrElse parsed.Query <> "" OrElse parsed.Fragment <> "" Then Throw New ServerApiException("인증 서버 주소 설정이 올바르지 않습니다. HTTPS API 주소를 확인하세요.", False)
        ' Zero is rejected, which is what ProgramId holds when nothing sets it, and so are
        ' negative numbers.
        If ProgramId <= 0 Then Throw New ServerApiException("렌탈 프로그램 번호가 아직 설정되지 않았습니다." & Environment.NewLine & "배포 담당자가 App.config의 RentalProgramId에 서버에 등록한 렌탈 전용 번호를 입력해야 합니다. 다른 프로그램의 번호는 사용하지 마세요.", False)
        If TimeoutSeconds < 1 OrElse TimeoutSeconds > 120 Then Throw New ServerApiException("서버 응답 대기 시간은 1~120초로 설정하세요.", False)
        ' Trims every trailing slash and adds one back, so ".../api" becomes ".../api/". Relative
        ' paths resolved against this URI then go under the api segment instead of replacing it.
        Return New Uri(parsed.AbsoluteUri.TrimEnd("/"c) & "/")
    End Function
End Class
End Namespace
