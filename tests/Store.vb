Imports RentalManager.Common
Imports RentalManager.Core
Imports RentalManager.Core.Models
Imports RentalManager.Core.Services
Imports RentalManager.Data.Backup
Imports RentalManager.Data.Database
Imports RentalManager.App

''' <summary>
''' AppServices over a fresh temporary data folder, behind the licence gate by the test's own call.
''' </summary>
Public NotInheritable Class Store
    ''' <summary>
    ''' Builds the full application service set over a new temporary data folder and exposes each
    ''' service as a field, so tests reach them directly. The constructor authorizes the licence
    ''' gate first; then, unless setup is False, it creates the directories, initializes the
    ''' database and signs in the administrator made by first-run setup. The helpers add a staff
    ''' user, customers, products and assets through the same services, and return whatever the save
    ''' calls return.
    ''' </summary>
    Public ReadOnly Services As New AppServices(New AppPaths(TestFolder.Create()))
    Public ReadOnly Paths As AppPaths = Services.Paths
    Public ReadOnly Session As SessionContext = Services.Session
    Public ReadOnly Database As DatabaseManager = Services.Database
    Public ReadOnly Authentication As AuthenticationService = Services.Authentication
    Public ReadOnly Catalog As CatalogService = Services.Catalog
    Public ReadOnly Rentals As RentalService = Services.Rentals
    Public ReadOnly Users As UserService = Services.Users
    Public ReadOnly Settings As SettingsService = Services.Settings
    Public ReadOnly Backups As BackupService = Services.Backups

    Public Sub New(Optional setup As Boolean = True)
        ' Field initializers run before this constructor body, so Services already exists here and
        ' the gate is authorized before any setup step.
        Services.ServerAuth.Gate.Authorize()
        ' With setup False the folder is left without directories, a database or a signed-in user.
        If setup Then
            Paths.EnsureDirectories()
            ' Runs after EnsureDirectories, so the folders already exist when the database is
            ' initialized.
            Database.InitializeDatabase()
            Session.CurrentUser = Authentication.SetupAndSignIn("테스트 렌탈", "admin", "관리자", "admin-pass")
        End If
    End Sub

    ''' <summary>
    ''' Adds a staff account and signs it in.
    ''' </summary>
    Public Sub SignInStaff()
        ' Login checks the same login id and password that Save stores here, so the two pairs of
        ' strings must stay equal.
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
