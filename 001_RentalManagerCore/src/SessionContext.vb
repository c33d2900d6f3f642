Imports RentalManager.Common
Imports RentalManager.Core.Models

''' <summary>
''' Holds the signed-in user and an optional server check, and turns both into guard calls that
''' return the user's id or throw a UserFriendlyException. The plain Require methods run the server
''' guard before the login check, while the Local variants skip the guard and check only the
''' in-memory user.
''' </summary>
Public NotInheritable Class SessionContext
    Public Property CurrentUser As AuthenticatedUser
    Public Property ServerAccessGuard As Action

    Public Sub RequireServerAccess()
        ' With no guard set this does nothing; a set guard can stop the caller only by throwing.
        If ServerAccessGuard IsNot Nothing Then ServerAccessGuard.Invoke()
    End Sub

    Public ReadOnly Property IsAdministrator As Boolean
        Get
            Return CurrentUser IsNot Nothing AndAlso CurrentUser.RoleCode = "ADMIN"
        End Get
    End Property

    Public Function RequireUser() As Long
        RequireServerAccess()
        Return RequireLocalUser()
    End Function

    Public Function RequireLocalUser() As Long
        If CurrentUser Is Nothing Then Throw New UserFriendlyException("로그인이 필요합니다.")
        Return CurrentUser.Id
    End Function

    Public Function RequireLocalAdministrator() As Long
        Dim id = RequireLocalUser()
        If Not IsAdministrator Then Throw New UserFriendlyException("관리자만 처리할 수 있습니다.")
        Return id
    End Function

    Public Function RequireAdministrator() As Long
        Dim id = RequireUser()
        If Not IsAdministrator Then Throw New UserFriendlyException("관리자만 처리할 수 있습니다.")
        Return id
    End Function
End Class
