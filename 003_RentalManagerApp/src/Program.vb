' Starts the desktop app and runs its session loop. It builds paths and services, connects global
' error handling, then holds a single-instance lock while it repeats these steps: server login,
' data preparation on a background task, first-run setup or user login, and the main window. A
' Finally on each pass clears the user and signs out any server session. The loop repeats only
' when the main window asked for logout and no restore is queued. RecoverServer is given to
' UiErrors as the reauthentication callback, so error handling can reconnect the existing session
' before falling back to the server login form.
Imports RentalManager.App.Forms
Imports RentalManager.Common
Imports RentalManager.App.UI

Friend Module Program
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' CatchException sends UI-thread exceptions to the Application.ThreadException handler
        ' below instead of ending the process.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        Dim paths = New AppPaths(Nothing)
        Dim services = New AppServices(paths)
        UiErrors.Logger = services.Logger
        ' Cleared in the outer Finally before ServerAuth is disposed, so error dialogs cannot
        ' start reconnects against a disposed object.
        UiErrors.Reauthenticate = Function(owner) RecoverServer(services, owner)
        AddHandler Application.ThreadException, Sub(sender, e) UiErrors.Show(Nothing, e.Exception)
        ' Exceptions from non-UI threads cannot be shown here; they are only logged, and only when
        ' the thrown object is an Exception.
        AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(sender, e)
                                                                   Dim failure = TryCast(e.ExceptionObject, Exception)
                                                                   If failure IsNot Nothing Then services.Logger.WriteError("UNHANDLED", failure)
                                                               End Sub

        Try
            ' The lock is held for every loop pass and released by Using when the loop ends or an
            ' exception escapes.
            paths.EnsureDirectories()
            Using paths.AcquireInstanceLock()
                Dim restartRequested As Boolean
                Do
                    restartRequested = False
                    Try
                        Using loginForm As New ServerLoginForm(services, False)
                            ' Cancelling any of the three login dialogs leaves the loop, and the
                            ' app then exits normally.
                            If loginForm.ShowDialog() <> DialogResult.OK Then Exit Do
                        End Using

                        Dim restoreNotice As String = ""
                        Dim firstRun As Boolean = False
                        ' The closure writes restoreNotice and firstRun on a thread-pool task, and
                        ' they are read only after ShowDialog returns. Order matters: access is
                        ' checked before a pending restore is applied, the restore is applied
                        ' before the database is initialized, and setup detection runs last so it
                        ' sees the restored data.
                        Using progress As New ProgressDialog("매장 데이터 준비", "기존 자료를 확인하고 있습니다. 데이터베이스를 임의로 초기화하지 않습니다.",
                                                            Function()
                                                                Return Task.Run(Sub()
                                                                                    services.ServerAuth.Gate.RequireAccess()
                                                                                    restoreNotice = services.Backups.ApplyPendingRestore()
                                                                                    services.Database.InitializeDatabase()
                                                                                    firstRun = services.Authentication.NeedsSetup()
                                                                                End Sub)
                                                            End Function)
                            progress.ShowDialog()
                            ' Rethrowing sends the failure to the outer Catch, but only after this
                            ' pass's Finally has signed out.
                            If progress.Failure IsNot Nothing Then Throw progress.Failure
                        End Using

                        If restoreNotice <> "" Then MessageBox.Show(restoreNotice, "데이터 복원", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        If firstRun Then
                            Using setupForm As New FirstRunForm(services)
                                If setupForm.ShowDialog() <> DialogResult.OK Then Exit Do
                                services.Session.CurrentUser = setupForm.AuthenticatedUser
                            End Using
                        Else
                            Using authForm As New LoginForm(services)
                                If authForm.ShowDialog() <> DialogResult.OK Then Exit Do
                                services.Session.CurrentUser = authForm.AuthenticatedUser
                            End Using
                        End If

                        Using mainForm As New MainForm(services)
                            Application.Run(mainForm)
                            ' A queued restore ends the loop instead of restarting, even when
                            ' logout was requested.
                            restartRequested = mainForm.WantsLogout AndAlso Not mainForm.HasQueuedRestore
                        End Using
                    Finally
                        ' Runs on every exit from a pass, including Exit Do and exceptions. A
                        ' sign-out failure is only logged, so it cannot hide the original
                        ' exception.
                        services.Session.CurrentUser = Nothing
                        If services.ServerAuth.CurrentSession IsNot Nothing Then
                            Using progress As New ProgressDialog("안전하게 로그아웃", "서버 세션을 정리합니다. 연결이 끊긴 경우 최대 3초 대기합니다.", Function() services.ServerAuth.SignOutAsync())
                                progress.ShowDialog()
                                If progress.Failure IsNot Nothing Then services.Logger.WriteError("SERVER_SIGN_OUT", progress.Failure)
                            End Using
                        End If
                    End Try
                Loop While restartRequested
            End Using
        Catch ex As Exception
            UiErrors.Show(Nothing, ex)
            ' The exit code is nonzero only when an exception reached this Catch.
            Environment.ExitCode = 1
        Finally
            UiErrors.Reauthenticate = Nothing
            services.ServerAuth.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True if a connection check on the current session succeeds. Otherwise it shows the
    ''' server login form and returns True only on OK. A failed check is shown to the user, but the
    ''' login form is still offered afterwards.
    ''' </summary>
    Private Function RecoverServer(services As AppServices, owner As IWin32Window) As Boolean
        Dim connected = False
        Using progress As New ProgressDialog("서버 연결 확인", "기존 세션으로 다시 연결합니다. 입력하던 내용은 유지됩니다.",
                                            Async Function()
                                                ' Assigned inside the async lambda and read only
                                                ' after the modal dialog closes.
                                                connected = Await services.ServerAuth.CheckNowAsync()
                                            End Function)
            progress.ShowDialog(owner)
            If progress.Failure IsNot Nothing Then UiErrors.Show(owner, progress.Failure)
        End Using

        If connected Then Return True
        Using loginForm As New ServerLoginForm(services, services.ServerAuth.CurrentSession IsNot Nothing)
            Return loginForm.ShowDialog(owner) = DialogResult.OK
        End Using
    End Function
End Module
