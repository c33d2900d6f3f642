' Account records in three shapes: an editable user row, a credential that adds the password
' digest and lockout state read during login, and an immutable signed-in identity returned once
' login or first setup succeeds.
Imports RentalManager.Common

Namespace Models

Public Class UserEdit
    Public Property Id As Long
    Public Property RowVersion As Long = 1
    Public Property LoginId As String = ""
    Public Property UserName As String = ""
    Public Property RoleCode As String = "STAFF"
    Public Property IsActive As Boolean = True
End Class

Public Class UserCredential
    Inherits UserEdit
    Public Property Digest As PasswordDigest
    Public Property FailedLoginCount As Integer
    ''' <summary>
    ''' Kept as text and parsed as UTC by the login check; null or empty means not locked.
    ''' </summary>
    Public Property LockedUntilUtc As String
End Class

Public NotInheritable Class AuthenticatedUser
    Public ReadOnly Property Id As Long
    Public ReadOnly Property LoginId As String
    Public ReadOnly Property UserName As String
    Public ReadOnly Property RoleCode As String

    Public Sub New(id As Long, loginId As String, userName As String, roleCode As String)
        _Id = id
        _LoginId = loginId
        _UserName = userName
        _RoleCode = roleCode
    End Sub
End Class

End Namespace
