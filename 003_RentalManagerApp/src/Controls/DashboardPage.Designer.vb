Namespace Controls
Partial Class DashboardPage
    Inherits UserControl

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _loadVersion += 1
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
