' Two sign-in dialogs share one pattern: each adds text fields and per-field checks to the edit
' form base, then its save action reads the field values and calls the authentication service on a
' background task. The first-run form creates the store and its first administrator, and the login
' form signs in an existing staff account. On success each stores the returned user in
' AuthenticatedUser and clears the password fields.
Imports RentalManager.Common
Imports RentalManager.Core
Imports RentalManager.Core.Models

Namespace Forms
    ''' <summary>최초 매장 설정. 서버의 실제 관리자/매장 정보를 만들고 첫 로그인을 완료합니다.</summary>
    Public NotInheritable Class FirstRunForm
        Inherits EditFormBase

        ''' <summary>
        ''' Set only after SetupAndSignIn returns, so it stays Nothing if setup throws.
        ''' </summary>
        Public Property AuthenticatedUser As AuthenticatedUser

        Public Sub New(services As AppServices)
            MyBase.New("매장 설정", "최초 실행입니다. 매장 이름과 첫 관리자 계정을 입력해 서버에 등록하세요.", "매장 설정 완료")

            ConfirmDiscardChanges = False
            ClientSize = New Size(980, 640)
            ConfigureWelcome(0, "매장 설정을 시작해 볼까요?", "매장 이름과 첫 관리자 계정을 만들면 대차 관리 업무를 바로 시작할 수 있어요.")
            MinimumSize = New Size(480, 400)

            Dim brandName = AddText("매장 이름", "", 120, False, False, False)
            Dim loginId = AddText("관리자 아이디", "", 40, False, False, False)
            Dim password = AddText("비밀번호", "", 128, False, True, False)
            Dim confirmPassword = AddText("비밀번호 확인", "", 128, False, True, False)
            Dim displayName = AddText("표시 이름", "", 80, False, False, False)
            SetHint(brandName, "이 PC가 연결될 매장 이름입니다.")
            SetHint(loginId, "매장 관리자 계정의 아이디입니다.")
            SetHint(password, "비밀번호 확인 칸과 같은 값을 입력하세요.")
            SetHint(displayName, "화면과 감사 로그에 표시할 관리자 이름입니다.")

            SetValidationAction(loginId, Sub() Validation.Login(loginId.Text))
            SetValidationAction(password, Sub() PasswordHasher.ValidatePassword(password.Text, "비밀번호"))
            ' The lambda reads password.Text when it runs, so it always compares against the
            ' current password, not the one typed earlier.
            SetValidationAction(confirmPassword,
                Sub()
                    PasswordHasher.ValidatePasswordConfirmation(password.Text, confirmPassword.Text, "비밀번호")
                End Sub)

            SaveAsyncAction = Async Function()
                                  ' Values are copied into locals on the UI thread because the
                                  ' Task.Run lambda must not touch the controls.
                                  Dim brand = brandName.Text
                                  Dim name = displayName.Text
                                  Dim login = loginId.Text
                                  Dim secret = password.Text
                                  ' The confirmation is checked again here, right before the
                                  ' server call, on the same values that will be sent.
                                  PasswordHasher.ValidatePasswordConfirmation(secret, confirmPassword.Text, "비밀번호")
                                  AuthenticatedUser = Await Task.Run(Function() services.Authentication.SetupAndSignIn(
                                                                         brand, login, name, secret))
                                  ' This line is reached only after a successful await, so a
                                  ' failed setup leaves both password boxes filled.
                                  password.Clear()
                                  confirmPassword.Clear()
                              End Function
        End Sub
    End Class

    ''' <summary>매장 직원 로그인.</summary>
    Public NotInheritable Class LoginForm
        Inherits EditFormBase

        Public Property AuthenticatedUser As AuthenticatedUser

        Public Sub New(services As AppServices)
            MyBase.New("매장 직원 로그인", "서버 인증을 완료했습니다. 이 PC에 등록된 매장 직원 계정으로 업무를 시작하세요.", "매장에 들어가기")

            ConfirmDiscardChanges = False
            ClientSize = New Size(970, 610)
            ConfigureWelcome(2, "다시 만나 반갑습니다.", "매장 직원 계정으로 로그인하면 이 PC에 보관된 자료를 이어서 사용할 수 있어요.")
            MinimumSize = New Size(480, 400)

            Dim loginId = AddText("아이디", "", 40, False, False, False)
            Dim password = AddText("비밀번호", "", 128, False, True, False)
            SetHint(loginId, "처음 매장 설정에서 만든 아이디 또는 관리자가 등록한 직원 아이디입니다.")
            SetHint(password, "5회 연속 실패하면 해당 매장 계정이 5분간 잠깁니다.")

            SetValidationAction(loginId, Sub() Validation.Login(loginId.Text))
            ' The check returns a message when the box is blank and an empty string otherwise.
            ' Unlike first run, no password strength rule applies here.
            SetFieldValidation(password,
                Function()
                    Return If(String.IsNullOrEmpty(password.Text), "매장 비밀번호를 입력하세요.", "")
                End Function)

            SaveAsyncAction = Async Function()
                                  Dim operatorLogin = loginId.Text
                                  Dim secret = password.Text
                                  AuthenticatedUser = Await Task.Run(Function() services.Authentication.Login(
                                                                         operatorLogin, secret))
                                  ' Only the password is cleared; the login id stays in its box.
                                  password.Clear()
                              End Function
        End Sub
    End Class
End Namespace
