' Builds the application's service graph once from the given paths. One database manager and one
' session context are created first and passed into every repository and service, so all of them
' share that database access and logged-in state. The session's server access guard calls back
' into the server session monitor's gate. A single user repository is shared by authentication and
' user management.
Imports RentalManager.App.Licensing
Imports RentalManager.Common
Imports RentalManager.Core
Imports RentalManager.Core.Services
Imports RentalManager.Data.Backup
Imports RentalManager.Data.Database
Imports RentalManager.Data.Repositories

Public NotInheritable Class AppServices

    Public ReadOnly Property ServerAuth As ServerSessionMonitor
    Public ReadOnly Property Paths As AppPaths
    Public ReadOnly Property Database As DatabaseManager
    Public ReadOnly Property Session As SessionContext
    Public ReadOnly Property Authentication As AuthenticationService
    Public ReadOnly Property Catalog As CatalogService
    Public ReadOnly Property Rentals As RentalService
    Public ReadOnly Property Users As UserService
    Public ReadOnly Property Settings As SettingsService
    Public ReadOnly Property Backups As BackupService
    Public ReadOnly Property Logger As AppLogger

    Public Sub New(ByVal appPaths As AppPaths)
        _Paths = appPaths
        _ServerAuth = New ServerSessionMonitor()
        ' ServerAuth must already be assigned here, because the delegate binds to the Gate object
        ' read at this moment.
        _Session = New SessionContext() With {.ServerAccessGuard = New Action(AddressOf ServerAuth.Gate.RequireAccess)}
        _Database = New DatabaseManager(appPaths)
        _Logger = New AppLogger(appPaths)
        Dim userRepository As New UserRepository(Database)
        _Authentication = New AuthenticationService(userRepository, Session)
        _Catalog = New CatalogService(New CatalogRepository(Database), Session)
        _Rentals = New RentalService(New RentalRepository(Database), Session)
        _Users = New UserService(userRepository, Session)
        _Settings = New SettingsService(New SettingsRepository(Database), Session)
        _Backups = New BackupService(Database, appPaths, Session)
    End Sub

End Class
