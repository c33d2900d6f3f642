Imports RentalManager.Common
Imports RentalManager.Core
Imports RentalManager.Core.Models
Imports RentalManager.Core.Services
Imports RentalManager.Data.Backup
Imports RentalManager.Data.Database
Imports RentalManager.Data.Repositories

''' <summary>
''' The services joined over a fresh temporary data folder as AppServices joins them, but with a
''' SessionContext that has no ServerAccessGuard: behind the licence gate by the test's own choice.
''' </summary>
Public NotInheritable Class Store
    Public ReadOnly Paths As New AppPaths(TestFolder.Create())
    Public ReadOnly Session As New SessionContext()
    Public ReadOnly Database As New DatabaseManager(Paths)
    Public ReadOnly Authentication As AuthenticationService
    Public ReadOnly Catalog As CatalogService
    Public ReadOnly Rentals As RentalService
    Public ReadOnly Users As UserService
    Public ReadOnly Settings As SettingsService
    Public ReadOnly Backups As BackupService

    Public Sub New(Optional setup As Boolean = True)
        Dim userRepository As New UserRepository(Database)
        Authentication = New AuthenticationService(userRepository, Session)
        Catalog = New CatalogService(New CatalogRepository(Database), Session)
        Rentals = New RentalService(New RentalRepository(Database), Session)
        Users = New UserService(userRepository, Session)
        Settings = New SettingsService(New SettingsRepository(Database), Session)
        Backups = New BackupService(Database, Paths, Session)
        If setup Then
            Paths.EnsureDirectories()
            Database.InitializeDatabase()
            Session.CurrentUser = Authentication.SetupAndSignIn("테스트 렌탈", "admin", "관리자", "admin-pass")
        End If
    End Sub

    ''' <summary>
    ''' Adds a staff account and signs it in.
    ''' </summary>
    Public Sub SignInStaff()
        Users.Save(New UserEdit With {.LoginId = "staff", .UserName = "직원"}, "staff-pass")
        Session.CurrentUser = Authentication.Login("staff", "staff-pass")
    End Sub

    Public Function AddCustomer(name As String) As Long
        Return Catalog.SaveCustomer(New Customer With {.CustomerName = name, .Mobile = "010-1234-5678"})
    End Function

    Public Function AddProduct(name As String, mode As String, Optional price As Long = 10000) As Long
        Return Catalog.SaveProduct(New Product With {.ProductName = name, .InventoryMode = mode, .DefaultRentalPrice = price})
    End Function

    Public Function AddAsset(productId As Long, serial As String) As Long
        Return Catalog.SaveAsset(New Asset With {.ProductId = productId, .SerialNumber = serial}, "")
    End Function
End Class
