Imports System.Security.Cryptography

Namespace Global.RentalManager.Common
''' <summary>
''' A stored password: Base64 hash and salt, the PBKDF2 iteration count and the algorithm name.
''' </summary>
Public Class PasswordDigest
    Public Property Hash As String = ""
    Public Property Salt As String = ""
    Public Property Iterations As Integer
    ''' <summary>
    ''' Defaults to AlgorithmName, so a digest built without setting it still verifies; Verify
    ''' rejects any other name.
    ''' </summary>
    Public Property Algorithm As String = PasswordHasher.AlgorithmName
End Class

''' <summary>
''' Derives and verifies salted PBKDF2-SHA256 digests. A password is 6 to 32 characters with no
''' white space.
''' </summary>
Public NotInheritable Class PasswordHasher
    ''' <summary>
    ''' The schema's default for Users.PasswordAlgorithm names this value.
    ''' </summary>
    Public Const AlgorithmName As String = "PBKDF2-SHA256"
    ''' <summary>
    ''' Only new digests use this count; Verify derives with the count stored in each digest, so
    ''' raising it leaves existing passwords valid.
    ''' </summary>
    Private Const DefaultIterations As Integer = 100000
    Private Const SaltBytes As Integer = 16
    Private Const HashBytes As Integer = 32

    Private Sub New()
    End Sub

    Public Shared Sub ValidatePassword(password As String, label As String)
        ' Nothing counts as empty and so fails the six-character minimum; length is counted in
        ' UTF-16 code units.
        Dim text = If(password, "")
        If text.Length < 6 OrElse text.Length > 32 Then Throw New UserFriendlyException(label & "은(는) 6~32자로 입력하세요.")
        If text.Any(Function(c) Char.IsWhiteSpace(c)) Then Throw New UserFriendlyException(label & "에는 공백을 사용할 수 없습니다.")
    End Sub

    Public Shared Sub ValidatePasswordConfirmation(password As String, confirmation As String, label As String)
        ' Ordinal comparison, so case and every character must match; Nothing and an empty string
        ' count as equal.
        If Not String.Equals(If(password, ""), If(confirmation, ""), StringComparison.Ordinal) Then Throw New UserFriendlyException(label & " 확인이 일치하지 않습니다.")
    End Sub

    Public Shared Function Create(password As String) As PasswordDigest
        ' Validation runs first, so a rejected password throws UserFriendlyException before any
        ' salt is drawn.
        ValidatePassword(password, "비밀번호")
        Dim salt(SaltBytes - 1) As Byte
        Using random = RandomNumberGenerator.Create()
            random.GetBytes(salt)
        End Using
        Return New PasswordDigest With {.Hash = Convert.ToBase64String(Derive(password, salt, DefaultIterations)), .Salt = Convert.ToBase64String(salt), .Iterations = DefaultIterations}
    End Function

    Public Shared Function Verify(password As String, digest As PasswordDigest) As Boolean
        ' Bad input gives False instead of throwing: a missing password or digest, a count below
        ' 1, or another algorithm name.
        If password Is Nothing OrElse digest Is Nothing OrElse digest.Iterations < 1 OrElse digest.Algorithm <> AlgorithmName Then Return False
        Dim expected, salt As Byte()
        Try
            expected = Convert.FromBase64String(digest.Hash)
            salt = Convert.FromBase64String(digest.Salt)
        Catch ex As FormatException
            Return False
        End Try
        ' A stored hash of any length other than 32 bytes fails here, so the loop below can index
        ' both arrays without running past either.
        If expected.Length <> HashBytes Then Return False
        Dim actual = Derive(password, salt, digest.Iterations)
        ' Every byte is compared, so the time taken does not tell how much matched.
        Dim difference = 0
        For i = 0 To HashBytes - 1
            ' CInt widens so the Xor is done on integers; any differing byte leaves a set bit,
            ' e.g. 0x3A Xor 0x3B gives 1, and Or keeps it to the end.
            difference = difference Or (CInt(expected(i)) Xor actual(i))
        Next
        Return difference = 0
    End Function

    Private Shared Function Derive(password As String, salt As Byte(), iterations As Integer) As Byte()
        ' The password is derived from its UTF-8 bytes, matching how Sha256Text encodes text.
        Using pbkdf2 As New Rfc2898DeriveBytes(Text.Encoding.UTF8.GetBytes(password), salt, iterations, HashAlgorithmName.SHA256)
            Return pbkdf2.GetBytes(HashBytes)
        End Using
    End Function
End Class
End Namespace
