' Lets administrators list, load and save user accounts, and each call checks the session's
' administrator role first. GetUser turns a stored credential into an editable form, and Save
' validates that form, hashes any new password and hands both to the repository.
Imports RentalManager.Common
Imports RentalManager.Core.Contracts
Imports RentalManager.Core.Models

Namespace Services

    Public NotInheritable Class UserService
        Private ReadOnly _repository As IUserRepository
        Private ReadOnly _session As SessionContext

        Public Sub New(repository As IUserRepository, session As SessionContext)
            _repository = repository
            _session = session
        End Sub

        Public Function ListUsers() As DataTable
            _session.RequireAdministrator()
            Return _repository.ReadUsers()
        End Function

        Public Function GetUser(id As Long) As UserEdit
            _session.RequireAdministrator()
            Dim value = _repository.GetCredential(id)
            If value Is Nothing Then Throw New UserFriendlyException("사용자를 찾을 수 없습니다.")
            ' Copies only the id, version, login, name, role and active flag into the editor form.
            Return New UserEdit With {.Id = value.Id, .RowVersion = value.RowVersion, .LoginId = value.LoginId, .UserName = value.UserName, .RoleCode = value.RoleCode, .IsActive = value.IsActive}
        End Function

        Public Function Save(value As UserEdit, newPassword As String) As Long
            Dim actor = _session.RequireAdministrator()
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            value.LoginId = Validation.Login(value.LoginId)
            value.UserName = Validation.Required(value.UserName, "사용자 이름", 60)
            Validation.Choice(value.RoleCode, "권한", "ADMIN", "STAFF")
            ' Stops the signed-in administrator from deactivating their own account or changing it
            ' to STAFF.
            If value.Id = actor AndAlso (Not value.IsActive OrElse value.RoleCode <> "ADMIN") Then _
                Throw New UserFriendlyException("로그인한 관리자 자신의 계정을 비활성화하거나 권한을 낮출 수 없습니다.")
            Dim digest As PasswordDigest = Nothing
            ' A digest is built for a new account (Id 0) or when a password was typed; editing an
            ' existing user with a blank password passes Nothing.
            If value.Id = 0 OrElse Not String.IsNullOrEmpty(newPassword) Then digest = PasswordHasher.Create(newPassword)
            Return _repository.SaveUser(value, digest, actor)
        End Function
    End Class

End Namespace
