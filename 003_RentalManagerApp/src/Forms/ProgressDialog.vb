' Shows an uncloseable dialog with a title, wrapped description and marquee bar while an
' asynchronous delegate runs. The work starts when the form is shown, and the closing guard
' cancels every close until it finishes. The dialog then closes itself with OK, or with Cancel and
' the caught exception kept in Failure.
Imports RentalManager.App.UI

Namespace Forms
    Public NotInheritable Class ProgressDialog
        Inherits Form

        Private ReadOnly _work As Func(Of Task)
        ''' <summary>
        ''' Starts True so the closing guard rejects every close request until RunWork clears it.
        ''' </summary>
        Private _running As Boolean = True

        ''' <summary>
        ''' Stays Nothing unless the work throws.
        ''' </summary>
        Public Property Failure As Exception

        Public Sub New(title As String, description As String, work As Func(Of Task))
            UiTheme.Apply(Me)
            Text = title
            ClientSize = New Size(570, 240)
            FormBorderStyle = FormBorderStyle.FixedDialog
            ControlBox = False
            StartPosition = FormStartPosition.CenterParent
            _work = work

            Padding = New Padding(16)
            Dim panel As New SurfacePanel() With {
                .Dock = DockStyle.Fill,
                .Padding = New Padding(22),
                .Shadow = False
            }
            Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .BackColor = Color.White}
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            layout.Controls.Add(UiTheme.Label(title, 15, True))
            Dim body = UiTheme.Label(description, 10, False)
            ' A zero height limit lets the description wrap at 450 pixels and grow downward.
            body.MaximumSize = New Size(450, 0)
            layout.Controls.Add(body)
            layout.Controls.Add(New ProgressBar() With {.Dock = DockStyle.Top, .Style = ProgressBarStyle.Marquee, .MarqueeAnimationSpeed = 25, .Height = 8})
            panel.Controls.Add(layout)
            Controls.Add(panel)

            AddHandler Shown, AddressOf RunWork
            AddHandler FormClosing, Sub(sender, e)
                                        If _running Then e.Cancel = True
                                    End Sub
        End Sub

        Private Async Sub RunWork(sender As Object, e As EventArgs)
            Try
                Await _work()
            Catch ex As Exception
                Failure = ex
            End Try
            ' Must be cleared before Close, or the FormClosing handler would cancel the dialog's
            ' own close.
            _running = False
            DialogResult = If(Failure Is Nothing, DialogResult.OK, DialogResult.Cancel)
            Close()
        End Sub
    End Class
End Namespace
