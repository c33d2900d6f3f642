' Keeps a licensing server session alive and mirrors its state into an access gate and status
' text. LoginAsync gets a session from the API client, authorizes the gate and starts a 15-second
' timer whose ticks call CheckNowAsync, which runs RunCheckAsync with the session, generation and
' cancellation token captured at that moment. Login and sign-out bump the generation and cancel
' the token, so results from an older session are dropped. Transient server errors are counted and
' block the gate after three in a row, while other server errors block it and stop the timer.
' StateChanged is raised after visible state changes so a UI can refresh.
Option Strict On
Option Explicit On

Imports System.Configuration
Imports RentalManager.Core.Licensing
Imports RentalManager.Data.Licensing

Namespace Licensing

    Public NotInheritable Class ServerSessionMonitor
        Implements IDisposable

        Private ReadOnly _client As EltatecApiClient
        Private ReadOnly _timer As New Timer() With {.Interval = 15000}
        Private _lifetime As New Threading.CancellationTokenSource()
        ''' <summary>
        ''' The in-flight check, shared by overlapping callers so a slow request is not duplicated
        ''' by the next tick.
        ''' </summary>
        Private _pending As Task(Of Boolean)
        ''' <summary>
        ''' Incremented by each login and sign-out; a check compares the value it captured with this
        ''' to tell whether its session is still current.
        ''' </summary>
        Private _generation As Integer
        ''' <summary>
        ''' Consecutive transient failures; reset to zero by a successful check or a new login.
        ''' </summary>
        Private _failures As Integer
        Private _disposed As Boolean
        Private _currentSession As ServerSession

        Public Event StateChanged As EventHandler

        Public ReadOnly Property Options As ServerAuthOptions
        Public ReadOnly Property Gate As New ServerAccessGate()

        Public Property CurrentSession As ServerSession
            Get
                Return _currentSession
            End Get
            Private Set(value As ServerSession)
                _currentSession = value
            End Set
        End Property

        Public Property StatusText As String = "서버 로그인 전"
        Public Property ExpiryText As String = ""

        Public Sub New()
            Dim programId As Integer
            ' A missing or non-numeric setting leaves programId at 0.
            Integer.TryParse(ConfigurationManager.AppSettings("RentalProgramId"), programId)
            Dim baseUrl = ConfigurationManager.AppSettings("ServerApiBaseUrl")
            Options = New ServerAuthOptions() With {
                .BaseUrl = If(String.IsNullOrWhiteSpace(baseUrl), "https://licensing.example/api/", baseUrl),
                .ProgramId = programId
            }
            _client = New EltatecApiClient(Options, Nothing)
            AddHandler _timer.Tick, AddressOf Tick
        End Sub

        Public Function CheckNowAsync() As Task(Of Boolean)
            If _disposed OrElse CurrentSession Is Nothing Then Return Task.FromResult(False)
            ' While a check is running, callers get the same task instead of starting a second
            ' request.
            If _pending IsNot Nothing AndAlso Not _pending.IsCompleted Then Return _pending
            _pending = RunCheckAsync(CurrentSession, _generation, _lifetime.Token)
            Return _pending
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            _timer.Stop()
            _timer.Dispose()
            _lifetime.Cancel()
            _lifetime.Dispose()
            _client.Dispose()
            CurrentSession = Nothing
            Gate.Block("프로그램이 종료되었습니다.")
        End Sub

        Public Async Function LoginAsync(
            loginId As String,
            password As String,
            cancellation As Threading.CancellationToken) As Task

            Dim session = Await _client.LoginAsync(loginId, password, cancellation)
            ' If disposal happened while the login was awaited, the new session is discarded.
            If _disposed Then Return

            ' Bumping the generation and replacing the token source cancels any check from the
            ' previous session and makes its result ignored. Clearing _pending lets the next tick
            ' start a fresh check rather than reuse the old task.
            _generation += 1
            _lifetime.Cancel()
            _lifetime.Dispose()
            _lifetime = New Threading.CancellationTokenSource()
            _pending = Nothing
            CurrentSession = session
            _failures = 0
            ExpiryText = session.ExpiresAtServer
            Gate.Authorize()
            StatusText = "서버 연결됨"
            _timer.Start()
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Function

        Private Async Sub Tick(sender As Object, e As EventArgs)
            Dim generation = _generation
            Try
                Await CheckNowAsync()
            Catch ex As Exception
                ' RunCheckAsync handles cancellation and server API errors itself, so this catches
                ' other exception types, ignoring them after disposal or a newer login or
                ' sign-out.
                If _disposed OrElse generation <> _generation Then Return
                Gate.Block("서버 확인을 완료하지 못했습니다. 다시 로그인하세요.")
                StatusText = "재로그인 필요"
                _timer.Stop()
                RaiseEvent StateChanged(Me, EventArgs.Empty)
            End Try
        End Sub

        Private Async Function RunCheckAsync(
            session As ServerSession,
            generation As Integer,
            cancellation As Threading.CancellationToken) As Task(Of Boolean)

            Dim changedAt As String
            Try
                changedAt = Await _client.CheckSessionAsync(session, cancellation)
                ' Example: a check starts with generation 1, the user logs in again meanwhile
                ' (generation 2), so the result returns False without touching the gate.
                If _disposed OrElse generation <> _generation OrElse
                   Not ReferenceEquals(session, CurrentSession) Then Return False
                _failures = 0
                ExpiryText = changedAt
                Gate.Authorize()
                StatusText = "서버 연결됨"
                _timer.Start()
                RaiseEvent StateChanged(Me, EventArgs.Empty)
                Return True
            Catch ex As OperationCanceledException
                Return False
            Catch ex As ServerApiException
                If _disposed OrElse generation <> _generation OrElse
                   Not ReferenceEquals(session, CurrentSession) Then Return False
                ' The timer keeps running on transient errors, so after the third failure blocks
                ' the gate, a later successful check re-authorizes it and resets the count.
                If ex.IsTransient Then
                    _failures += 1
                    StatusText = "서버 재연결 중 (" & _failures.ToString() & "/3)"
                    If _failures >= 3 Then
                        Gate.Block("서버 연결을 3회 연속 확인하지 못했습니다.")
                        StatusText = "연결 확인 필요 · 입력 내용 유지"
                    End If
                Else
                    Gate.Block(ex.Message)
                    StatusText = "서버 재로그인 필요 · 입력 내용 유지"
                    _timer.Stop()
                End If
                RaiseEvent StateChanged(Me, EventArgs.Empty)
                Return False
            End Try
        End Function

        Public Async Function SubmitFeedbackAsync(draft As FeedbackDraft) As Task(Of Long)
            Gate.RequireAccess()
            If _disposed OrElse CurrentSession Is Nothing Then
                Throw New ServerAccessRequiredException("서버에 다시 로그인한 뒤 접수하세요.")
            End If
            Try
                Return Await _client.SubmitFeedbackAsync(CurrentSession, draft, _lifetime.Token)
            Catch ex As ServerAccessRequiredException
                Gate.Block(ex.Message)
                StatusText = "서버 재로그인 필요 · 입력 내용 유지"
                RaiseEvent StateChanged(Me, EventArgs.Empty)
                Throw
            End Try
        End Function

        Public Async Function SignOutAsync() As Task
            ' Captured before local state is cleared so the logout request can still name the old
            ' session.
            Dim session = CurrentSession
            _timer.Stop()
            _generation += 1
            _lifetime.Cancel()
            _pending = Nothing
            CurrentSession = Nothing
            Gate.Block("서버 로그인이 필요합니다.")
            StatusText = "서버 로그인 전"
            ' No event is raised once the monitor has been disposed.
            If Not _disposed Then RaiseEvent StateChanged(Me, EventArgs.Empty)
            If session Is Nothing Then Return
            ' The logout request gets at most three seconds; cancellation and server errors are
            ' swallowed because local sign-out has already finished.
            Using timeout As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(3))
                Try
                    Await _client.LogoutAsync(session, timeout.Token)
                Catch ex As OperationCanceledException
                Catch ex As ServerApiException
                End Try
            End Using
        End Function

    End Class

End Namespace
