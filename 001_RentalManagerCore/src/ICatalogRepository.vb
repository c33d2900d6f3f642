' Declares the data-access contracts that services call for catalog lists and records, rental
' orders with invoices and payments, company and backup settings, and user credentials. Catalog
' reads and archiving pick their target with the CatalogList value, while separate typed getters
' and savers handle single records. Save methods return a Long and take the acting user's id, and
' several mutating calls also take a row version alongside the id.
Imports RentalManager.Core.Models

''' <summary>
''' Each member carries an explicit number, so reordering the members does not change the value
''' passed to ReadList, SetArchived or Lookups.
''' </summary>
Public Enum CatalogList
    Customers = 0
    Products = 1
    Assets = 2
    Categories = 3
    Policies = 4
    Stocks = 5
    Audit = 6
End Enum

Namespace Contracts

    Public Interface ICatalogRepository
        Function ReadList(kind As CatalogList, keyword As String, includeArchived As Boolean) As DataTable
        Function GetCustomer(id As Long) As Customer
        Function GetProduct(id As Long) As Product
        Function GetAsset(id As Long) As Asset
        Function GetCategory(id As Long) As Category
        Function GetPolicy(id As Long) As RentalPolicy
        Function SaveCustomer(value As Customer, actorId As Long) As Long
        Function SaveProduct(value As Product, actorId As Long) As Long
        Function SaveAsset(value As Asset, reason As String, actorId As Long) As Long
        Function SaveCategory(value As Category, actorId As Long) As Long
        Function SavePolicy(value As RentalPolicy, actorId As Long) As Long
        ''' <summary>
        ''' One call serves every catalog kind; the row version and actor id travel with the id, and
        ''' the Boolean covers both setting and clearing the archived flag.
        ''' </summary>
        Sub SetArchived(kind As CatalogList, id As Long, rowVersion As Long, archived As Boolean, actorId As Long)
        Function Lookups(kind As CatalogList, Optional inventoryMode As String = "") As List(Of LookupItem)
        Sub AdjustStock(productId As Long, delta As Integer, reason As String, actorId As Long)
        Function ReadStockHistory(productId As Long) As DataTable
        Function ReadAssetHistory(assetId As Long) As DataTable
        Function ReadDashboard() As DashboardSummary
    End Interface

    Public Interface IRentalRepository
        Function SaveReservation(value As RentalOrder, actorId As Long) As Long
        Function GetOrder(id As Long) As RentalOrder
        ''' <summary>
        ''' Moves an order by a named action rather than through separate methods; the fee and note
        ''' go with it, and the version pairs with the id as in SetArchived.
        ''' </summary>
        Sub Transition(id As Long, version As Long, action As String, fee As Long, note As String, actorId As Long)
        Function GenerateMonthlyInvoices(month As Date, actorId As Long) As Integer
        Function RecordPayment(invoiceId As Long, amount As Long, method As String, note As String, actorId As Long) As Long
        Sub VoidPayment(id As Long, reason As String, actorId As Long)
        Function ReadOrders(stage As String, keyword As String) As DataTable
        Function ReadInvoices(keyword As String) As DataTable
        Function ReadPayments(invoiceId As Long) As DataTable
        Function ReadEvents(orderId As Long) As DataTable
        Function AssetChoices(productId As Long) As List(Of LookupItem)
    End Interface

    Public Interface ISettingsRepository
        Function GetCompany() As CompanyInfo
        Sub SaveCompany(value As CompanyInfo, actorId As Long)
        Function GetSetting(key As String, defaultValue As String) As String
        Sub SaveBackupSettings(onExit As Boolean, retention As Integer, actorId As Long)
        Sub AddAudit(actorId As Long, action As String, entity As String, description As String)
    End Interface

    Public Interface IUserRepository
        Function CountUsers() As Long
        Function FindCredential(loginId As String) As UserCredential
        Function GetCredential(id As Long) As UserCredential
        ''' <summary>
        ''' Takes a precomputed password digest, never a plain password, so hashing happens before
        ''' the repository is reached.
        ''' </summary>
        Function CreateFirstAdministrator(companyName As String, loginId As String, userName As String, digest As Common.PasswordDigest) As Long
        Function RecordLoginResult(id As Long, rowVersion As Long, success As Boolean) As Boolean
        Sub ChangePassword(id As Long, rowVersion As Long, digest As Common.PasswordDigest, actorId As Long)
        Function ReadUsers() As DataTable
        Function SaveUser(value As UserEdit, digest As Common.PasswordDigest, actorId As Long) As Long
    End Interface

End Namespace
