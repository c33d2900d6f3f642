Imports System.IO
Imports System.Security.Cryptography

Namespace Global.RentalManager.Common
''' <summary>
''' SHA-256 as lowercase hexadecimal text.
''' </summary>
Public NotInheritable Class FileHash
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The text is hashed as its UTF-8 bytes, so the result equals Sha256File on a file holding
    ''' that text as UTF-8 without a byte order mark.
    ''' </summary>
    Public Shared Function Sha256Text(text As String) As String
        Using sha = SHA256.Create()
            Return Hex(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text)))
        End Using
    End Function

    Public Shared Function Sha256File(path As String) As String
        Using sha = SHA256.Create(), stream = File.OpenRead(path)
            Return Hex(sha.ComputeHash(stream))
        End Using
    End Function

    Private Shared Function Hex(bytes As Byte()) As String
        ' Each byte becomes two lowercase digits, so every SHA-256 result is 64 characters long.
        Return String.Concat(bytes.Select(Function(b) b.ToString("x2")))
    End Function
End Class
End Namespace
