' Defines the licensing data types: an immutable server session checked when it is built,
' exceptions that carry user-facing messages, a gate that records whether server access is
' allowed, and a feedback draft that checks and builds a message body. The gate shares one flag
' and reason under a single lock. Authorize and Block change that state, and RequireAccess throws
' while access is blocked. Callers therefore check the gate before saving, and entered input is
' kept while they log in again.
Namespace Licensing
Public NotInheritable Class ServerSession
    Public ReadOnly Property LoginId As String
    Public ReadOnly Property ProgramId As Integer
    Public ReadOnly Property Token As String
    Public ReadOnly Property ProgramName As String
    Public ReadOnly Property UserName As String
    Public ReadOnly Property ExpiresAtServer As String

    Public Sub New(loginId As String, programId As Integer, token As String, programName As String, userName As String, expiresAtServer As String)
        ' Construction fails if the login is blank, the program number is zero or negative, or the
        ' token is blank. The other three text fields become empty strings when passed Nothing, so
        ' readers never get null from them.
        If String.IsNullOrWhiteSpace(loginId) OrElse programId <= 0 OrElse String.IsNullOrWhiteSpace(token) Then
            Throw New ArgumentException("서버 계정, 프로그램 번호와 토큰이 필요합니다.")
        End If
        Me.LoginId = loginId
        Me.ProgramId = programId
        Me.Token = token
        Me.ProgramName = If(programName, "")
        Me.UserName = If(userName, "")
        Me.ExpiresAtServer = If(expiresAtServer, "")
    End Sub
End Class

Public Class ServerApiException
    Inherits RentalManager.Common.UserFriendlyException
    Public ReadOnly Property IsTransient As Boolean

    ''' <summary>
    ''' IsTransient is False unless the code that throws the exception passes True.
    ''' </summary>
    Public Sub New(message As String, Optional isTransient As Boolean = False)
        MyBase.New(message)
        Me.IsTransient = isTransient
    End Sub
End Class

Public NotInheritable Class ServerAccessRequiredException
    Inherits RentalManager.Common.UserFriendlyException
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public NotInheritable Class ServerAccessGate
    Private ReadOnly _sync As New Object()
    Private _allowed As Boolean
    ''' <summary>
    ''' The gate starts blocked with a login-required reason and stays blocked until Authorize is
    ''' called.
    ''' </summary>
    Private _reason As String = "서버 로그인이 필요합니다."

    Public ReadOnly Property IsAllowed As Boolean
        Get
            SyncLock _sync
                Return _allowed
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Reason As String
        Get
            SyncLock _sync
                Return _reason
            End SyncLock
        End Get
    End Property

    Public Sub Authorize()
        SyncLock _sync
            _allowed = True
            _reason = ""
        End SyncLock
    End Sub

    Public Sub Block(reason As String)
        SyncLock _sync
            _allowed = False
            ' A blank or null reason is replaced by a default prompt to log in again, so
            ' RequireAccess always has text to show.
            _reason = If(String.IsNullOrWhiteSpace(reason), "서버 로그인을 다시 진행하세요.", reason)
        End SyncLock
    End Sub

    Public Sub RequireAccess()
        ' The flag and the reason are read under the same lock, so a concurrent Block cannot pair
        ' a new flag with an old reason.
        SyncLock _sync
            If Not _allowed Then
                Throw New ServerAccessRequiredException(_reason & Environment.NewLine & "입력한 내용은 유지됩니다. 서버에 다시 로그인한 뒤 저장하세요.")
            End If
        End SyncLock
    End Sub
End Class

Public NotInheritable Class FeedbackDraft
    Public Property Category As String = ""
    Public Property Subject As String = ""
    Public Property Message As String = ""
    Public Property Contact As String = ""
    Public Property ProgramVersion As String = ""
    Public Property IncludeDiagnostics As Boolean
    Public Property Diagnostics As String = ""

    Public Function BuildMessage() As String
        Dim body = (If(Message, "")).Trim()
        If body.Length = 0 Then Throw New ServerApiException("개선 요청 내용을 입력하세요.")
        ' Limits apply to trimmed text: category and version up to 50 characters, subject and
        ' contact up to 200. The message body has no cap of its own until diagnostics are
        ' appended.
        If (If(Category, "")).Trim().Length > 50 OrElse (If(Subject, "")).Trim().Length > 200 OrElse (If(Contact, "")).Trim().Length > 200 OrElse (If(ProgramVersion, "")).Trim().Length > 50 Then
            Throw New ServerApiException("분류·제목·회신 연락처의 입력 길이를 확인하세요.")
        End If
        If IncludeDiagnostics AndAlso Not String.IsNullOrWhiteSpace(Diagnostics) Then
            body &= Environment.NewLine & Environment.NewLine & "[사용자가 첨부한 최근 오류 정보]" & Environment.NewLine & Diagnostics.Trim()
        End If
        ' For example, a 9,000-character message plus 1,500 characters of diagnostics, joined by
        ' two line breaks and a header, exceeds 10,000 and is rejected, even though the message
        ' alone would pass.
        If body.Length > 10000 Then Throw New ServerApiException("오류 정보를 포함한 전체 내용은 10,000자까지 접수할 수 있습니다. 내용을 줄이거나 오류 정보 첨부를 해제하세요.")
        Return body
    End Function
End Class

End Namespace
