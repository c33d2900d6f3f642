Imports System.Drawing.Drawing2D
Imports RentalManager.App.UI

Namespace Forms
''' <summary>로컬 클라이언트 서버에서 사용할 서버 계정 비밀번호를 입력받는 독립 창이다.</summary>
Partial Public NotInheritable Class ServerLoginForm
    Inherits EditFormBase

    ''' <summary>
    ''' hasSession is True when a server session still exists (a reconnect); the form then starts
    ''' from that session's login id.
    ''' </summary>
    Public Sub New(services As AppServices, hasSession As Boolean)
        MyBase.New("서버 로그인", "렌탈 프로그램 이용 계정으로 인증 서버에 로그인하세요. 인증을 마치면 이 PC의 매장 자료를 엽니다.", "서버 로그인")

        ConfirmDiscardChanges = False
        ClientSize = New Size(970, 610)
        ConfigureWelcome(0, "어서 오세요.", "서버 계정으로 로그인하면 이용 기간을 확인하고 매장 업무를 시작할 수 있어요.")
        MinimumSize = New Size(480, 400)

        Dim session = services.ServerAuth.CurrentSession
        Dim loginId = AddText("서버 아이디", If(hasSession AndAlso session IsNot Nothing, session.LoginId, ""), 100, False, False, False)
        Dim password = AddText("서버 비밀번호", "", 128, False, True, False)
        SetHint(loginId, "프로그램 번호 " & services.ServerAuth.Options.ProgramId.ToString() & "에 등록된 서버 계정입니다.")
        SetHint(password, "비밀번호는 인증 서버로만 보내며 이 PC에 저장하지 않습니다.")

        SaveAsyncAction = Async Function()
                              ' The monitor starts its session timer on the UI thread, so the
                              ' sign-in is awaited here rather than on a worker thread.
                              Await services.ServerAuth.LoginAsync(loginId.Text, password.Text, Threading.CancellationToken.None)
                              password.Clear()
                          End Function
    End Sub
End Class
End Namespace
