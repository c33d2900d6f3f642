' Talks to an authentication server over JSON POST requests for login, session checks, logout and
' feedback submission. Each public method builds a dictionary body and sends it through PostAsync,
' which applies the timeout, maps HTTP status codes to errors and caps the response size. Login,
' session and logout replies are bar-delimited text that ParseSuccess splits and checks. Feedback
' replies are a JSON object instead. Failures surface as ServerApiException, whose second argument
' marks retryable (transient) errors, while cancellation by the caller surfaces as
' OperationCanceledException.
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading
Imports System.Web.Script.Serialization
Imports RentalManager.Core.Licensing

Namespace Licensing
    ''' <summary>서버 인증 API 클라이언트입니다. 계정 로그인·세션 확인과 개선 요청 전송을 지원합니다.</summary>
    Public NotInheritable Class EltatecApiClient
        Implements IDisposable

        ''' <summary>
        ''' One cap is used in three places: character length in ParseSuccess, bytes read in
        ''' PostAsync, and MaxJsonLength for the deserializers.
        ''' </summary>
        Private Const MaximumResponseBytes As Integer = 65536
        Private ReadOnly _options As ServerAuthOptions
        Private ReadOnly _http As HttpClient

        Public Sub New(options As ServerAuthOptions, Optional handler As HttpMessageHandler = Nothing)
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
            _options = options
            If handler Is Nothing Then
                ' With redirects turned off, a 3xx reply reaches the status check in PostAsync, so
                ' the request body, including a password, is never resent to another address.
                handler = New HttpClientHandler() With {.AllowAutoRedirect = False, .UseCookies = False}
            End If
            ' The client-level timeout is disabled because PostAsync enforces TimeoutSeconds
            ' through a linked token. The True argument makes the client dispose the handler too,
            ' including one passed in by the caller.
            _http = New HttpClient(handler, True) With {.Timeout = Timeout.InfiniteTimeSpan}
            _http.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
        End Sub

        ''' <summary>
        ''' The action becomes the "type" field; both "Session" and "Closed" are posted to the same
        ''' "Session" path.
        ''' </summary>
        Private Shared Function SessionBody(action As String, session As ServerSession) As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object)() From {
                {"type", action}, {"id", session.LoginId}, {"programId", session.ProgramId}, {"sessionToken", session.Token}
            }
        End Function

        ''' <summary>인증 서버 로그인 응답을 구조 검증하고 서버 세션 DTO로 변환합니다.</summary>
        Public Shared Function ParseLogin(raw As String, loginId As String, programId As Integer) As ServerSession
            ' Field 1 is a date, field 2 the session token, and optional fields 3 and 4 follow.
            Dim parts = ParseSuccess(raw)
            ' The token must be non-blank, at most 512 characters and free of control characters.
            If parts.Length < 3 OrElse String.IsNullOrWhiteSpace(parts(2)) OrElse parts(2).Length > 512 OrElse
                parts(2).Any(Function(c) Char.IsControl(c)) Then Throw Malformed()
            ' Missing optional fields default to "" and to the login id. For example, "true｜｜abc"
            ' yields token "abc", an empty date, "" and the login id.
            Return New ServerSession(loginId, programId, parts(2), If(parts.Length > 3, parts(3), ""), If(parts.Length > 4, parts(4), loginId), ValidateDate(parts(1)))
        End Function

        ''' <summary>서버 본문을 파싱하고 거절 응답을 분류합니다.</summary>
        Public Shared Function ParseSuccess(raw As String) As String()
            If String.IsNullOrWhiteSpace(raw) OrElse raw.Length > MaximumResponseBytes Then Throw Malformed()
            ' Whitespace is trimmed, then a leading byte-order mark, then whitespace again, so
            ' spaces around the mark cannot break the true/false comparison below.
            Dim text = raw.Trim().TrimStart(ChrW(&HFEFF)).Trim()
            ' A reply wrapped as a JSON string literal is unescaped first; deserializer failures
            ' are reported as malformed.
            If text.StartsWith("""", StringComparison.Ordinal) Then
                Try
                    text = New JavaScriptSerializer() With {.MaxJsonLength = MaximumResponseBytes, .RecursionLimit = 4}.Deserialize(Of String)(text)
                Catch ex As ArgumentException
                    Throw Malformed()
                Catch ex As InvalidOperationException
                    Throw Malformed()
                End Try
            End If
            If String.IsNullOrWhiteSpace(text) Then Throw Malformed()
            ' The separator is the full-width vertical bar (U+FF5C), not the ASCII '|'.
            Dim parts = text.Split("｜"c)
            If parts.Length < 2 Then Throw Malformed()
            ' The comparison is case-insensitive, so "FALSE" counts as a rejection.
            If String.Equals(parts(0), "false", StringComparison.OrdinalIgnoreCase) Then
                Dim reason = parts(1)
                ' A "msg(...)" wrapper is removed. For example, "msg(expired)" has length 12, and
                ' Substring(4, 7) gives "expired".
                If reason.StartsWith("msg(", StringComparison.Ordinal) AndAlso reason.EndsWith(")", StringComparison.Ordinal) Then reason = reason.Substring(4, reason.Length - 5)
                If String.IsNullOrWhiteSpace(reason) Then reason = "서버에서 인증을 거절했습니다. 계정과 이용 기간을 확인하세요."
                If reason.Length > 500 Then reason = reason.Substring(0, 500)
                ' A rejection is not transient, because retrying the same credentials would give
                ' the same answer.
                Throw New ServerApiException(reason, False)
            End If
            ' Any first field other than true or false is treated as a format error.
            If Not String.Equals(parts(0), "true", StringComparison.OrdinalIgnoreCase) Then Throw Malformed()
            Return parts
        End Function

        ''' <summary>
        ''' A blank value means no date and returns "". Any other value must match the format
        ''' exactly and is returned as the original string, not as a parsed Date.
        ''' </summary>
        Private Shared Function ValidateDate(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return ""
            Dim ignored As Date
            If Not Date.TryParseExact(value, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, ignored) Then Throw Malformed()
            Return value
        End Function

        ''' <summary>
        ''' This returns the exception rather than throwing it, so callers write Throw Malformed()
        ''' and the compiler sees the exit.
        ''' </summary>
        Private Shared Function Malformed() As ServerApiException
            Return New ServerApiException("인증 서버 응답 형식이 올바르지 않습니다. 로그인은 완료되지 않았습니다. 서버 API 주소와 응답 형식을 확인하세요.", False)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _http.Dispose()
        End Sub

        Public Async Function LoginAsync(loginId As String, password As String, cancellation As CancellationToken) As Task(Of ServerSession)
            ' The id is trimmed in both the body and the session, but the password is sent
            ' unchanged and only an empty one is rejected.
            If String.IsNullOrWhiteSpace(loginId) Then Throw New ServerApiException("서버 아이디를 입력하세요.", False)
            If String.IsNullOrEmpty(password) Then Throw New ServerApiException("서버 비밀번호를 입력하세요.", False)
            Dim raw = Await PostAsync("Login", New Dictionary(Of String, Object)() From {
                {"type", "login"}, {"id", loginId.Trim()}, {"pw", password}, {"programId", _options.ProgramId}
            }, cancellation).ConfigureAwait(False)
            Return ParseLogin(raw, loginId.Trim(), _options.ProgramId)
        End Function

        Public Async Function CheckSessionAsync(session As ServerSession, cancellation As CancellationToken) As Task(Of String)
            If session Is Nothing Then Throw New ServerApiException("서버 로그인 정보가 없습니다.", False)
            Dim raw = Await PostAsync("Session", SessionBody("Session", session), cancellation).ConfigureAwait(False)
            Dim parts = ParseSuccess(raw)
            If parts.Length < 2 Then Throw Malformed()
            ' Returns the date field from the reply, which may be "".
            Return ValidateDate(parts(1))
        End Function

        Public Async Function LogoutAsync(session As ServerSession, cancellation As CancellationToken) As Task
            ' A missing session makes logout a no-op, while a session with a blank token is an
            ' error.
            If session Is Nothing Then Return
            If String.IsNullOrWhiteSpace(session.Token) Then Throw New ServerApiException("빈 토큰으로 서버 로그아웃을 요청할 수 없습니다.", False)
            Dim raw = Await PostAsync("Session", SessionBody("Closed", session), cancellation).ConfigureAwait(False)
            ' The parsed result is discarded; the call only raises a rejection or format error.
            ParseSuccess(raw)
        End Function

        ''' <summary>서버 세션으로 개선 요청을 전송하고 접수 번호를 반환합니다.</summary>
        Public Async Function SubmitFeedbackAsync(session As ServerSession, draft As FeedbackDraft, cancellation As CancellationToken) As Task(Of Long)
            ' A session created for a different ProgramId is refused before anything is sent.
            If session Is Nothing OrElse session.ProgramId <> _options.ProgramId Then Throw New ServerApiException("이 프로그램의 서버 계정으로 다시 로그인하세요.", False)
            If draft Is Nothing Then Throw New ServerApiException("개선 요청 내용을 입력하세요.", False)
            Dim body = SessionBody("Submit", session)
            ' Null draft fields are sent as empty strings.
            body.Add("category", (If(draft.Category, "")).Trim())
            body.Add("subject", (If(draft.Subject, "")).Trim())
            body.Add("message", draft.BuildMessage())
            body.Add("contact", (If(draft.Contact, "")).Trim())
            body.Add("programVersion", (If(draft.ProgramVersion, "")).Trim())
            ' Uses local time formatted with the invariant culture.
            body.Add("clientTime", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
            Dim raw As String
            Try
                raw = Await PostAsync("Feedback", body, cancellation).ConfigureAwait(False)
            Catch ex As ServerApiException When ex.IsTransient
                Throw New ServerApiException("접수 결과를 확인하지 못했습니다. 중복 접수를 피하려면 접수 여부를 확인한 뒤 다시 시도하세요. " & ex.Message, True)
            End Try
            ' 네트워크와 무관한 하드 계약 위반이므로 POST를 반복하지 않고 실패로 종료합니다.
            Try
                ' Unlike the other endpoints, this one replies with a JSON object rather than
                ' bar-delimited text.
                Dim doc = New JavaScriptSerializer() With {.MaxJsonLength = MaximumResponseBytes, .RecursionLimit = 4}.Deserialize(Of Dictionary(Of String, Object))(raw)
                Dim success As Object = Nothing, id As Object = Nothing
                ' "success" must be the Boolean true, and "feedbackId" must deserialize as Integer
                ' or Long, so strings and decimals are rejected.
                If doc IsNot Nothing AndAlso doc.TryGetValue("success", success) AndAlso TypeOf success Is Boolean AndAlso CBool(success) AndAlso
                   doc.TryGetValue("feedbackId", id) AndAlso (TypeOf id Is Integer OrElse TypeOf id Is Long) Then
                    Dim value As Long
                    ' Only a positive id is accepted. For example,
                    ' {"success":true,"feedbackId":42} returns 42, and a feedbackId of 0 falls
                    ' through to the error below.
                    If Long.TryParse(Convert.ToString(id, CultureInfo.InvariantCulture), value) AndAlso value > 0 Then Return value
                End If
            Catch ex As ArgumentException
            Catch ex As InvalidOperationException
            End Try
            ' Parse errors are swallowed above so that every unusable reply ends here with one
            ' non-transient message.
            Throw New ServerApiException("접수 완료 응답을 확인하지 못했습니다. 작성 내용은 유지됩니다. 접수 여부를 확인한 뒤 다시 시도하세요.", False)
        End Function

        ''' <summary>JSON POST 공통 전송입니다. 토큰·비밀번호는 예외 메시지에 포함하지 않습니다.</summary>
        Private Async Function PostAsync(path As String, body As Dictionary(Of String, Object), cancellation As CancellationToken) As Task(Of String)
            ' The base address is validated on every request. A relative path replaces the last
            ' segment of a base address that lacks a trailing slash.
            Dim baseUri = _options.ValidatedBaseUri()
            Dim serializer = New JavaScriptSerializer()
            Using linked = CancellationTokenSource.CreateLinkedTokenSource(cancellation)
                ' The linked token is also used for reading the body, so the timer covers the
                ' whole exchange, not just the headers.
                linked.CancelAfter(TimeSpan.FromSeconds(_options.TimeoutSeconds))
                Try
                    Using request As New HttpRequestMessage(HttpMethod.Post, New Uri(baseUri, path))
                        request.Content = New StringContent(serializer.Serialize(body), Text.Encoding.UTF8, "application/json")
                        ' ResponseHeadersRead lets the body be streamed and capped below instead
                        ' of being buffered whole.
                        Using response As HttpResponseMessage = Await _http.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, linked.Token).ConfigureAwait(False)
                            If Not response.IsSuccessStatusCode Then
                                Dim status = CInt(response.StatusCode)
                                ' A 401 from the feedback endpoint uses a separate exception type,
                                ' so callers can prompt for a new login.
                                If path = "Feedback" AndAlso status = 401 Then Throw New ServerAccessRequiredException("서버 로그인 세션을 확인할 수 없습니다. 다시 로그인한 뒤 접수하세요.")
                                If status = 401 OrElse status = 403 Then
                                    Throw New ServerApiException("인증 서버가 접근을 거절했습니다. 계정과 프로그램 이용 권한을 확인하세요.", False)
                                ElseIf status >= 300 AndAlso status <= 399 Then
                                    Throw New ServerApiException("인증 서버가 다른 주소로 이동을 요청했습니다. 비밀번호 보호를 위해 자동 이동하지 않습니다. 서버 주소를 확인하세요.", False)
                                End If
                                ' Server errors (5xx), 408 and 429 are marked transient; other
                                ' statuses are not.
                                Throw New ServerApiException("인증 서버 요청을 완료하지 못했습니다. HTTP " & status.ToString() & " · 잠시 후 다시 시도하세요.", status >= 500 OrElse status = 408 OrElse status = 429)
                            End If
                            If response.Content Is Nothing Then Throw Malformed()
                            Dim declaredLength = response.Content.Headers.ContentLength
                            ' A declared oversize length fails early. The read loop still enforces
                            ' the cap when the header is absent or wrong.
                            If declaredLength.HasValue AndAlso declaredLength.Value > MaximumResponseBytes Then Throw Malformed()
                            Using stream As Stream = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                                Using buffer As New MemoryStream()
                                    Dim chunk(4095) As Byte, read As Integer
                                    Do
                                        read = Await stream.ReadAsync(chunk, 0, chunk.Length, linked.Token).ConfigureAwait(False)
                                        If read = 0 Then Exit Do
                                        ' The check runs before writing, so the buffer never grows
                                        ' past the cap.
                                        If buffer.Length + read > MaximumResponseBytes Then Throw Malformed()
                                        buffer.Write(chunk, 0, read)
                                    Loop
                                    Return Text.Encoding.UTF8.GetString(buffer.ToArray())
                                End Using
                            End Using
                        End Using
                    End Using
                Catch ex As OperationCanceledException
                    ' Cancellation by the caller is rethrown as cancellation. Otherwise the linked
                    ' timer fired, and that is reported as a transient timeout.
                    If cancellation.IsCancellationRequested Then Throw New OperationCanceledException(cancellation)
                    Throw New ServerApiException("서버 응답 대기 시간이 초과되었습니다. 인터넷 연결을 확인하고 다시 시도하세요.", True)
                Catch ex As HttpRequestException
                    ' Connection and certificate failures are treated as transient.
                    Throw New ServerApiException("인증 서버에 연결하지 못했습니다. 인터넷 연결, 서버 주소 또는 인증서 상태를 확인하세요.", True)
                Catch ex As IOException
                    Throw New ServerApiException("서버 응답을 받는 도중 연결이 끊겼습니다. 다시 시도하세요.", True)
                End Try
            End Using
        End Function
    End Class
End Namespace
