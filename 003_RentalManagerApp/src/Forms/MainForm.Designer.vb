Imports RentalManager.App.UI

Namespace Forms
Partial Class MainForm
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _clock.Stop() : _clock.Dispose()
            If _accountMenu IsNot Nothing Then _accountMenu.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly _content As Panel
    Private ReadOnly _status As Label
    Private ReadOnly _serverStatus As Label
    Private ReadOnly _reconnectButton As Button
    Private ReadOnly _search As CueTextBox
    Private ReadOnly _accountMenu As ContextMenuStrip
    Private ReadOnly _clock As New Timer With {.Interval = 30000}
    Private ReadOnly _timeLabel As Label
    Private ReadOnly _headerLayout As TableLayoutPanel
    Private ReadOnly _headerSearch As InputSurface
    Private ReadOnly _headerActions As FlowLayoutPanel
    Private ReadOnly _footerLayout As TableLayoutPanel
End Class
End Namespace
