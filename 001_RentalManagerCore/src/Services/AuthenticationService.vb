' Handles first-run setup, sign-in and self-service password change on top of the user repository,
' checking the shared session context before any repository call. Setup validates the company,
' login and name, hashes the password and creates the first administrator, returning an identity
' with role ADMIN. Login rejects unknown, inactive or currently locked accounts and verifies the
' digest. It records the outcome against the row version before acting on it, so a failed attempt
' is stored even though the method then throws.
Imports RentalManager.Common
Imports RentalManager.Core.Contracts
Imports RentalManager.Core.Models

Namespace Services

Public NotInheritable Class AuthenticationService
    Private ReadOnly _users As IUserRepository
    Private ReadOnly _session As SessionContext

    Public Sub New(users As IUserRepository, session As SessionContext)
        _users = users
        _session = session
    End Sub

    Public Function NeedsSetup() As Boolean
        _session.RequireServerAccess()
        Return _users.CountUsers() = 0
    End Function

    Public Sub Setup(company As String, login As String, name As String, password As String)
        SetupAndSignIn(company, login, name, password)
    End Sub

    Public Function SetupAndSignIn(company As String, login As String, name As String, password As String) As AuthenticatedUser
        _session.RequireServerAccess()
        company = Validation.Required(company, "업체명", 120)
        login = Validation.Login(login)
        name = Validation.Required(name, "관리자 이름", 60)
        Dim digest = PasswordHasher.Create(password)
        _session.RequireServerAccess()
        Dim userId = _users.CreateFirstAdministrator(company, login, name, digest)
        Return New AuthenticatedUser(userId, login, name, "ADMIN")
    End Function

    Public Function Login(loginId As String, password As String) As AuthenticatedUser
        _session.RequireServerAccess()
        loginId = Validation.Login(loginId)
        Dim credential = _users.FindCredential(loginId)
        ' Unknown and inactive accounts get the same message as a wrong password, so the reply
        ' does not show which login ids exist.
        If credential Is Nothing OrElse Not credential.IsActive Then Throw New UserFriendlyException("아이디 또는 비밀번호를 확인하세요.")
        If Not String.IsNullOrEmpty(credential.LockedUntilUtc) AndAlso DbTime.ParseUtc(credential.LockedUntilUtc) > Date.UtcNow Then
            Throw New UserFriendlyException("로그인 실패로 계정이 잠겼습니다. 5분 후 다시 시도하세요.")
        End If
        Dim success = PasswordHasher.Verify(password, credential.Digest)
        ' Recording happens before the success check. A false return refuses the login even when
        ' the password was right, using the row version read just above.
        If Not _users.RecordLoginResult(credential.Id, credential.RowVersion, success) Then Throw New UserFriendlyException("계정 상태가 변경되었습니다. 다시 로그인하세요.")
        If Not success Then Throw New UserFriendlyException("아이디 또는 비밀번호를 확인하세요. 5회 실패 시 5분 동안 잠깁니다.")
        Return New AuthenticatedUser(credential.Id, credential.LoginId, credential.UserName, credential.RoleCode)
    End Function

    Public Sub ChangeMyPassword(currentPassword As String, newPassword As String)
        Dim userId = _session.RequireUser()
        Dim credential = _users.GetCredential(userId)
        If credential Is Nothing OrElse Not credential.IsActive OrElse Not PasswordHasher.Verify(currentPassword, credential.Digest) Then
            Throw New UserFriendlyException("현재 비밀번호를 확인하세요.")
        End If
        _users.ChangePassword(userId, credential.RowVersion, PasswordHasher.Create(newPassword), userId)
    End Sub
End Class

End Namespace
