Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports RentalManager.App.Licensing
Imports RentalManager.Core.Licensing
Imports RentalManager.Data.Licensing
Imports Xunit

Public Class LicensingTests
    ''' <summary>
    ''' Answers every request with the response the test gives, and keeps what was sent.
    ''' </summary>
    Private NotInheritable Class Answer
        Inherits HttpMessageHandler
        ''' <summary>
        ''' Each entry is the request path, a space, then the request body, which the tests search
        ''' for fields.
        ''' </summary>
        Public ReadOnly Sent As New List(Of String)
        Private ReadOnly _respond As Func(Of HttpResponseMessage)

        ''' <summary>
        ''' The body defaults to empty, and each request gets a new response built from the same
        ''' status and body.
        ''' </summary>
        Public Sub New(status As HttpStatusCode, Optional body As String = "")
            _respond = Function() New HttpResponseMessage(status) With {.Content = New StringContent(body)}
        End Sub

        ''' <summary>
        ''' Records the request before answering so assertions can inspect it after the call.
        ''' </summary>
        Protected Overrides Async Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
            Sent.Add(request.RequestUri.AbsolutePath & " " & Await request.Content.ReadAsStringAsync())
            Return _respond()
        End Function
    End Class

    ''' <summary>
    ''' Builds a client with a local base URL and program id 33 that sends through the given handler
    ''' instead of the network.
    ''' </summary>
    Private Shared Function Client(handler As Answer) As EltatecApiClient
        Return New EltatecApiClient(New ServerAuthOptions With {.BaseUrl = "https://localhost:8443/api", .ProgramId = 33}, handler)
    End Function

    ''' <summary>
    ''' A fixed session whose token the feedback request must carry.
    ''' </summary>
    Private Shared ReadOnly Session As New ServerSession("tester", 33, "token-1", "렌탈", "테스터", "2027-01-31 23:59:59")

    <Fact>
    Public Sub LoginReturnsTheSessionWithItsExpiry()
        ' A successful login answer is a true flag followed by expiry, token and two more fields,
        ' split by the full-width bar.
        Dim handler As New Answer(HttpStatusCode.OK, "true｜2027-01-31 23:59:59｜token-1｜렌탈 PRO｜테스터")
        Using api = Client(handler)
            ' The login id is trimmed, and the request goes to the Login path with the program id
            ' in its body.
            Dim result = api.LoginAsync(" tester ", "pw", CancellationToken.None).Result
            Assert.Equal("tester", result.LoginId)
            Assert.Equal("token-1", result.Token)
            Assert.Equal("2027-01-31 23:59:59", result.ExpiresAtServer)
        End Using
        Assert.StartsWith("/api/Login ", handler.Sent.Single())
        Assert.Contains("""programId"":33", handler.Sent.Single())
    End Sub

    ''' <summary>
    ''' Blocking on Result wraps the failure in an AggregateException. The inner exception must be a
    ''' ServerApiException, whose message and transient flag the callers check.
    ''' </summary>
    Private Shared Function Failure(status As HttpStatusCode, body As String) As ServerApiException
        Using api = Client(New Answer(status, body))
            Dim thrown = Assert.ThrowsAny(Of AggregateException)(Function() api.LoginAsync("tester", "pw", CancellationToken.None).Result)
            Return Assert.IsType(Of ServerApiException)(thrown.InnerException)
        End Using
    End Function

    <Fact>
    Public Sub RefusalsAndBadAnswersMapToTheirMessages()
        ' A false flag passes the server's message through, and a short field list or a non-text
        ' answer is a format error. 401 and 403 are refusals; a redirect and 400 are not
        ' transient, while 503 is.
        Assert.Equal("기간 만료", Failure(HttpStatusCode.OK, "false｜msg(기간 만료)").Message)
        Assert.Contains("응답 형식", Failure(HttpStatusCode.OK, "true｜2027-01-31").Message)
        Assert.Contains("응답 형식", Failure(HttpStatusCode.OK, "<html>").Message)
        Assert.Contains("거절", Failure(HttpStatusCode.Unauthorized, "").Message)
        Assert.Contains("거절", Failure(HttpStatusCode.Forbidden, "").Message)
        Dim redirect = Failure(HttpStatusCode.Redirect, "")
        Assert.Contains("이동", redirect.Message)
        Assert.False(redirect.IsTransient)
        Dim unavailable = Failure(HttpStatusCode.ServiceUnavailable, "")
        Assert.Contains("HTTP 503", unavailable.Message)
        Assert.True(unavailable.IsTransient)
        Assert.False(Failure(HttpStatusCode.BadRequest, "").IsTransient)
    End Sub

    <Fact>
    Public Sub SessionCheckReturnsTheServerDate()
        ' The answer arrives wrapped in JSON quotes, and the client still returns the date inside.
        Using api = Client(New Answer(HttpStatusCode.OK, """true｜2027-02-28 23:59:59"""))
            Assert.Equal("2027-02-28 23:59:59", api.CheckSessionAsync(Session, CancellationToken.None).Result)
        End Using
    End Sub

    <Fact>
    Public Sub FeedbackSendsTheSessionAndReturnsTheReceipt()
        ' A JSON receipt yields the feedback id. The request carries the session token, the
        ' message and, since IncludeDiagnostics is set, the diagnostics.
        Dim handler As New Answer(HttpStatusCode.OK, "{""success"":true,""feedbackId"":42}")
        Dim draft As New FeedbackDraft With {.Message = "출고 화면 개선", .IncludeDiagnostics = True, .Diagnostics = "10:00:00 UI System.IO.IOException"}
        Using api = Client(handler)
            Assert.Equal(42L, api.SubmitFeedbackAsync(Session, draft, CancellationToken.None).Result)
        End Using
        Dim sent = handler.Sent.Single()
        Assert.StartsWith("/api/Feedback ", sent)
        Assert.Contains("""sessionToken"":""token-1""", sent)
        Assert.Contains("출고 화면 개선", sent)
        Assert.Contains("System.IO.IOException", sent)
        ' An unauthorized answer to feedback becomes ServerAccessRequiredException rather than a
        ' plain API error.
        Using api = Client(New Answer(HttpStatusCode.Unauthorized))
            Dim thrown = Assert.ThrowsAny(Of AggregateException)(Function() api.SubmitFeedbackAsync(Session, draft, CancellationToken.None).Result)
            Assert.IsType(Of ServerAccessRequiredException)(thrown.InnerException)
        End Using
    End Sub

    <Fact>
    Public Sub GateStaysClosedBeforeAndAfterARefusedSignIn()
        ' With no session the gate refuses access. A sign-in that fails must neither open the gate
        ' nor leave a current session.
        Using monitor As New ServerSessionMonitor()
            Assert.Throws(Of ServerAccessRequiredException)(Sub() monitor.Gate.RequireAccess())
            Assert.ThrowsAny(Of AggregateException)(Sub() monitor.LoginAsync("tester", "pw", CancellationToken.None).Wait())
            Assert.False(monitor.Gate.IsAllowed)
            Assert.Throws(Of ServerAccessRequiredException)(Sub() monitor.Gate.RequireAccess())
            Assert.Null(monitor.CurrentSession)
        End Using
    End Sub
End Class
