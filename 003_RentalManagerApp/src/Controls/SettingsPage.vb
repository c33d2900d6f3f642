' Builds the store settings screen: a company-name card, an automatic-backup options card, manual
' backup and folder buttons, and a restore zone. The constructor creates every control and wires
' all handlers, and the services object supplies settings, paths, backups and logging. The
' `_result` label is shared: saving the backup settings writes to it, and `CreateBackup` writes
' its outcome there too. `CreateBackup` and `RestoreBackup` run the service call on a background
' task inside a modal progress dialog. They then rethrow the dialog's recorded failure so one
' `Catch` reports it. After a restore is queued, `RestoreQueued` tells the host about it.
Imports RentalManager.App.Forms
Imports RentalManager.App.UI

Namespace Controls

Public NotInheritable Class SettingsPage
    Inherits UserControl

    Private ReadOnly _services As AppServices
    Private ReadOnly _editors As Editors
    ''' <summary>
    ''' Holds the company name read at construction; it is refreshed only when the company editor
    ''' reports a saved change.
    ''' </summary>
    Private ReadOnly _companyLabel As Label
    ''' <summary>
    ''' Initialised from the stored exit-backup flag and read back only when the save button is
    ''' clicked.
    ''' </summary>
    Private ReadOnly _autoBackup As CheckBox
    ''' <summary>
    ''' Edits the saved retention count; manual backups use the stored value, not whatever is
    ''' currently typed here.
    ''' </summary>
    Private ReadOnly _retention As NumericUpDown
    ''' <summary>
    ''' Status line shared by the settings-save handler and CreateBackup; each writes its own colour
    ''' and text, replacing the previous message.
    ''' </summary>
    Private ReadOnly _result As Label

    ''' <summary>
    ''' Raised only after the restore was queued without error and the user dismissed the
    ''' confirmation message.
    ''' </summary>
    Public Event RestoreQueued As EventHandler

    Public Sub New(services As AppServices, editors As Editors)
        _services = services
        _editors = editors
        ' Layout is designed at 96 DPI; Dpi mode rescales child sizes and margins on higher-DPI
        ' screens.
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = AutoScaleMode.Dpi
        Dock = DockStyle.Fill
        AutoScroll = True
        BackColor = UiTheme.Canvas
        Padding = New Padding(24)

        Dim root = UiTheme.Stack(0)
        root.Controls.Add(UiTheme.Label("매장 설정", 21, True))
        Dim intro = UiTheme.Label("업체 정보를 관리하고, 소중한 자료를 정기적으로 백업하세요.", 10, False)
        intro.ForeColor = UiTheme.Muted
        root.Controls.Add(intro)

        ' Cards flow into at most two columns, each at least 320 pixels wide, so narrow windows
        ' fall back to one column.
        Dim grid As New ResponsiveCardsPanel With {
            .MaximumColumns = 2,
            .MinimumCardWidth = 320,
            .CardHeight = 268,
            .MeasureContentHeight = True,
            .Gap = 16,
            .Margin = New Padding(0, 16, 0, 18)}
        Dim companyCard = UiTheme.Card(22)
        Dim companyFace = UiTheme.Stack(0)
        companyFace.BackColor = Color.White
        companyFace.Controls.Add(New IconBadge With {
            .Glyph = UiGlyph.Home,
            .AccentColor = UiTheme.Accent,
            .Margin = New Padding(0, 0, 0, 10)})
        companyFace.Controls.Add(UiTheme.Label("우리 매장", 10, False))
        _companyLabel = UiTheme.WrappedLabel(_services.Settings.Company().CompanyName, 16, True)
        _companyLabel.Dock = DockStyle.Top
        companyFace.Controls.Add(_companyLabel)
        Dim editCompany = UiTheme.Button("업체 정보 수정", False)
        UiTheme.SetGlyph(editCompany, UiGlyph.Document)
        AddHandler editCompany.Click, Sub(sender, e)
                                          Try
                                              ' Company() returns True only when the editor saved;
                                              ' only then is the name re-read from settings, and
                                              ' any failure is shown as an error dialog.
                                              If _editors.Company(Me) Then _companyLabel.Text = _services.Settings.Company().CompanyName
                                          Catch ex As Exception
                                              UiErrors.Show(Me, ex)
                                          End Try
                                      End Sub
        companyFace.Controls.Add(editCompany)
        companyCard.Controls.Add(companyFace)
        grid.Controls.Add(companyCard)

        Dim backupCard = UiTheme.Card(22)
        Dim backupFace = UiTheme.Stack(0)
        backupFace.BackColor = Color.White
        backupFace.Controls.Add(UiTheme.Label("자동 백업", 13, True))
        _autoBackup = New CheckBox With {
            .Text = "종료 · 로그아웃 시 자동으로 백업",
            .Checked = _services.Settings.BackupOnExit(),
            .AutoSize = True,
            .Margin = New Padding(0, 10, 0, 14)}
        backupFace.Controls.Add(_autoBackup)
        Dim retentionRow = UiTheme.Actions()
        Dim lbl = UiTheme.Label("최근 백업 보존 개수", 9, False)
        lbl.Margin = New Padding(0, 13, 12, 4)
        retentionRow.Controls.Add(lbl)
        Dim retentionValue As New InputSurface With {
            .LogicalPreferredWidth = 120,
            .Width = 120,
            .Height = 46,
            .Name = "BackupRetentionInput"}
        ' Value is assigned after Minimum and Maximum, so the stored retention must lie within 1
        ' to 365; NumericUpDown throws for values outside that range.
        _retention = New NumericUpDown With {
            .Minimum = 1,
            .Maximum = 365,
            .Value = _services.Settings.BackupRetention(),
            .BorderStyle = BorderStyle.None,
            .Dock = DockStyle.Fill,
            .AccessibleName = "자동 백업 보존 개수"}
        retentionValue.SetContent(_retention, Nothing)
        retentionRow.Controls.Add(retentionValue)
        backupFace.Controls.Add(retentionRow)
        Dim saveBackup = UiTheme.Button("설정 저장", True)
        UiTheme.SetGlyph(saveBackup, UiGlyph.Check)
        AddHandler saveBackup.Click, Sub(sender, e)
                                         Try
                                             ' Both settings are saved in one call; with no
                                             ' decimal places the box holds whole numbers, so a
                                             ' value of 30D converts to 30.
                                             _services.Settings.SaveBackupSettings(_autoBackup.Checked, Decimal.ToInt32(_retention.Value))
                                             _result.ForeColor = UiTheme.Green
                                             _result.Text = "자동 백업 설정을 저장했습니다."
                                         Catch ex As Exception
                                             UiErrors.Show(Me, ex)
                                         End Try
                                     End Sub
        backupFace.Controls.Add(saveBackup)
        backupCard.Controls.Add(backupFace)
        grid.Controls.Add(backupCard)
        root.Controls.Add(grid)

        Dim headerCard = UiTheme.Card(22)
        headerCard.AutoSize = True
        headerCard.Dock = DockStyle.Top
        headerCard.Margin = New Padding(0, 0, 0, 18)
        Dim header = UiTheme.Stack(0)
        header.BackColor = Color.White
        header.Controls.Add(UiTheme.Label("지금 자료를 보관할까요?", 14, True))
        Dim backupIntro = UiTheme.WrappedLabel("DB와 첨부파일을 하나의 백업으로 보관합니다. 수동 백업은 자동 정리하지 않습니다.", 9.5F, False)
        backupIntro.ForeColor = UiTheme.Muted
        backupIntro.MaximumSize = New Size(900, 0)
        header.Controls.Add(backupIntro)

        Dim actions = UiTheme.Actions()
        Dim backupNow = UiTheme.Button("지금 백업", True)
        Dim openBackup = UiTheme.Button("백업 폴더", False)
        Dim openData = UiTheme.Button("자료 저장 폴더", False)
        UiTheme.SetGlyph(backupNow, UiGlyph.Shield)
        UiTheme.SetGlyph(openBackup, UiGlyph.Folder)
        UiTheme.SetGlyph(openData, UiGlyph.Folder)
        actions.Controls.AddRange({backupNow, openBackup, openData})
        header.Controls.Add(actions)
        ' Manual backup uses a named method because it needs progress handling and layered error
        ' reporting.
        AddHandler backupNow.Click, AddressOf CreateBackup
        ' The folder paths are read when clicked, so the buttons always open the current
        ' configured locations.
        AddHandler openBackup.Click, Sub(sender, e) OpenFolder(_services.Paths.BackupDirectory)
        AddHandler openData.Click, Sub(sender, e) OpenFolder(_services.Paths.RootDirectory)

        ' Created after the save handler that uses it; that closure reads the field at click time,
        ' when it is already set.
        _result = UiTheme.WrappedLabel("", 9, False)
        _result.MaximumSize = New Size(900, 0)
        header.Controls.Add(_result)
        ' Shows the database file path, not the backup folder, so the user knows where live data
        ' sits.
        Dim path = UiTheme.WrappedLabel("저장 위치: " & _services.Paths.DatabaseFile, 9, False)
        path.MaximumSize = New Size(900, 0)
        path.ForeColor = UiTheme.Muted
        header.Controls.Add(path)
        headerCard.Controls.Add(header)
        root.Controls.Add(headerCard)

        Dim storageInfo = UiTheme.WrappedLabel(
            "DB와 백업 ZIP은 암호화되어 있지 않습니다. 로그인은 DB 파일을 암호화하지 않습니다." & Environment.NewLine &
            "같은 디스크에만 저장한 백업은 디스크 고장에 대비할 수 없으므로, 외장 저장장치 등 별도 매체에도 보관하세요.", 9, False)
        storageInfo.ForeColor = UiTheme.Muted
        storageInfo.MaximumSize = New Size(900, 0)
        root.Controls.Add(storageInfo)

        Dim restoreZone As New SurfacePanel With {.Dock = DockStyle.Top, .AutoSize = True}
        restoreZone.SurfaceColor = Color.FromArgb(255, 249, 249)
        restoreZone.Outline = Color.FromArgb(244, 218, 221)
        restoreZone.Padding = New Padding(22)
        restoreZone.Margin = New Padding(0, 24, 0, 0)
        restoreZone.Shadow = False
        Dim restoreStack = UiTheme.Stack(0)
        Dim restoreTitle = UiTheme.Label("백업 시점으로 되돌리기", 13, True)
        restoreTitle.ForeColor = UiTheme.Danger
        restoreStack.Controls.Add(restoreTitle)
        Dim restoreIntro = UiTheme.WrappedLabel(
            "현재 자료를 선택한 백업의 내용으로 교체합니다. 일반적인 백업 생성과는 다른 작업입니다." & Environment.NewLine &
            "기존 자료를 먼저 보존하고 백업을 검증한 뒤, 다음 실행 시 복원을 적용합니다.", 9.5F, False)
        restoreIntro.MaximumSize = New Size(900, 0)
        restoreIntro.ForeColor = UiTheme.Muted
        restoreStack.Controls.Add(restoreIntro)
        Dim restoreButton = UiTheme.Button("백업에서 복원", False)
        restoreButton.ForeColor = UiTheme.Danger
        UiTheme.SetGlyph(restoreButton, UiGlyph.ReturnItem)
        AddHandler restoreButton.Click, AddressOf RestoreBackup
        restoreStack.Controls.Add(restoreButton)
        restoreZone.Controls.Add(restoreStack)
        root.Controls.Add(restoreZone)
        Controls.Add(root)
        ' Re-caps wrapped labels to the visible width. For example, at width 800: 800 − 48 padding
        ' − 72 = 680. A width of 300 gives 180, which is raised to the 240 floor. A height of 0
        ' leaves height unlimited, so text wraps downward. Until the first resize, the 900-pixel
        ' cap applies.
        AddHandler Resize, Sub(sender, e)
                               Dim labelWidth = Math.Max(240, Me.Width - Padding.Horizontal - 72)
                               For Each wrapped In {storageInfo, _result, path, backupIntro, restoreIntro}
                                   wrapped.MaximumSize = New Size(labelWidth, 0)
                               Next
                           End Sub
    End Sub

    ''' <summary>
    ''' With UseShellExecute, a directory path opens in the shell's file browser; a missing folder
    ''' or shell error is reported instead of crashing.
    ''' </summary>
    Private Sub OpenFolder(folder As String)
        Try
            Process.Start(New ProcessStartInfo With {.FileName = folder, .UseShellExecute = True})
        Catch ex As Exception
            UiErrors.Show(Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs a manual backup off the UI thread while a modal progress dialog blocks input, then
    ''' reports success or failure inline in the status label.
    ''' </summary>
    Private Sub CreateBackup(sender As Object, e As EventArgs)
        Try
            Dim createdFileName As String = ""
            ' Retention comes from saved settings, so an unsaved edit in the retention box has no
            ' effect here.
            Dim retention = _services.Settings.BackupRetention()
            Using progress = New ProgressDialog(
                "백업을 만들고 있습니다",
                "고객·상품·자산 정보와 첨부파일을 함께 보관합니다. " &
                "완료될 때까지 잠시 기다려 주세요.",
                Async Function()
                    ' The file name is captured through the closure and is only read after the
                    ' dialog has closed.
                    createdFileName = Await Task.Run(Function() _services.Backups.CreateBackup(False, retention))
                End Function)
                progress.ShowDialog(FindForm())
                ' The dialog records the work's exception instead of throwing; rethrowing sends it
                ' to the outer Catch below.
                If progress.Failure IsNot Nothing Then
                    Throw progress.Failure
                End If
            End Using
            _result.ForeColor = UiTheme.Accent
            _result.Text = "백업을 완료했습니다." & Environment.NewLine & createdFileName
            ' Recording history is kept separate: a failure here is logged and noted on screen,
            ' but the finished backup is not reported as failed.
            Try
                _services.Settings.RecordMaintenance("BACKUP", "수동 백업 생성")
            Catch auditEx As Exception
                _services.Logger.WriteError("BACKUP_AUDIT", auditEx)
                _result.Text &= Environment.NewLine & "백업은 완료했지만 작업 이력 기록은 실패했습니다."
            End Try
        Catch ex As Exception
            ' Any backup failure, including one rethrown from the dialog, is shown inline in the
            ' danger colour rather than as a popup.
            _result.ForeColor = UiTheme.Danger
            _result.Text = "백업을 완료하지 못했습니다." & Environment.NewLine & UiErrors.Message(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Two user gates come first: picking a ZIP and confirming a warning whose default button is
    ''' No. Cancelling either returns with nothing changed. Otherwise QueueRestore runs in the
    ''' background under a progress dialog.
    ''' </summary>
    Private Sub RestoreBackup(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog With {
            .Title = "복원할 백업 선택",
            .Filter = "렌탈 백업 ZIP (*.zip)|*.zip",
            .InitialDirectory = _services.Paths.BackupDirectory,
            .CheckFileExists = True}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            If MessageBox.Show(Me,
                    "현재 고객·상품·자산·사용자 정보가 선택한 백업 내용으로 교체됩니다." & Environment.NewLine &
                    "현재 데이터는 먼저 보존합니다. 복원을 예약하고 프로그램을 종료하시겠습니까?",
                    "백업 복원 확인",
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Warning,
                    MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
            Try
                ' Read on the UI thread before the background task starts, so the task needs no
                ' access to the dialog.
                Dim selectedBackup = dialog.FileName
                Using progress = New ProgressDialog(
                    "복원할 백업 확인",
                    "백업 내용을 검증하고 현재 자료를 별도로 보존합니다. " &
                    "완료 전에는 자료를 교체하지 않습니다.",
                    Function() Task.Run(Sub() _services.Backups.QueueRestore(selectedBackup)))
                    progress.ShowDialog(FindForm())
                    If progress.Failure IsNot Nothing Then
                        Throw progress.Failure
                    End If
                End Using
                MessageBox.Show(Me,
                    "복원이 예약되었습니다. 프로그램을 다시 실행하면 적용됩니다." & Environment.NewLine &
                    "서버 로그인 후, 복원한 백업에 저장된 매장 계정으로 로그인해야 합니다.",
                    "복원 예약",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
                ' Raised only after the user acknowledges the message, so the host reacts once the
                ' restart instruction has been seen.
                RaiseEvent RestoreQueued(Me, EventArgs.Empty)
            Catch ex As Exception
                UiErrors.Show(Me, ex)
            Finally
                ' Runs on both success and failure, so the wait cursor never stays on.
                UseWaitCursor = False
            End Try
        End Using
    End Sub
End Class

End Namespace
