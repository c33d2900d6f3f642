Namespace Global.RentalManager.Common
''' <summary>
''' An error whose message is meant for staff and is shown unchanged.
''' </summary>
Public Class UserFriendlyException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
End Namespace
