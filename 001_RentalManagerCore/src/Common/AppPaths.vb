Imports System.IO

Namespace Global.RentalManager.Common
''' <summary>
''' The data folder: Data (the database), Attachments, Images, Backups, Recovery and Logs under one
''' root.
''' </summary>
Public NotInheritable Class AppPaths
    Public ReadOnly Property RootDirectory As String

    ''' <summary>
    ''' Nothing uses this user's local application data folder.
    ''' </summary>
    Public Sub New(rootDirectory As String)
        If String.IsNullOrWhiteSpace(rootDirectory) Then rootDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "RentalManagerPRO")
        Me.RootDirectory = Path.GetFullPath(rootDirectory)
    End Sub

    Public ReadOnly Property DatabaseFile As String
        Get
            Return Path.Combine(RootDirectory, "Data", "RentalManager.db")
        End Get
    End Property

    ''' <summary>
    ''' Kept outside Data, so it survives when the Data folder is lost.
    ''' </summary>
    Public ReadOnly Property InitializedMarker As String
        Get
            Return Path.Combine(RootDirectory, "initialized.marker")
        End Get
    End Property

    Public ReadOnly Property BackupDirectory As String
        Get
            Return Path.Combine(RootDirectory, "Backups")
        End Get
    End Property

    Public ReadOnly Property RecoveryDirectory As String
        Get
            Return Path.Combine(RootDirectory, "Recovery")
        End Get
    End Property

    Public ReadOnly Property LogDirectory As String
        Get
            Return Path.Combine(RootDirectory, "Logs")
        End Get
    End Property

    Public Sub EnsureDirectories()
        For Each folder In {"Data", "Attachments", "Images", "Backups", "Recovery", "Logs"}
            Directory.CreateDirectory(Path.Combine(RootDirectory, folder))
        Next
    End Sub

    ''' <summary>
    ''' Held until disposed; a second holder, in this process or another, is refused.
    ''' </summary>
    Public Function AcquireInstanceLock() As IDisposable
        Directory.CreateDirectory(RootDirectory)
        Dim stream As FileStream = Nothing
        Try
            stream = New FileStream(Path.Combine(RootDirectory, "instance.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            stream.Lock(0, 1)
            Return stream
        Catch ex As IOException
            If stream IsNot Nothing Then stream.Dispose()
            Throw New UserFriendlyException("프로그램이 이미 실행 중입니다. 열려 있는 창을 사용하세요.", ex)
        End Try
    End Function
End Class
End Namespace
