Imports System.IO
Imports RentalManager.Common
Imports RentalManager.Core
Imports RentalManager.Core.Models
Imports RentalManager.Data.Database
Imports Xunit

Public Class DataTests
    <Fact>
    Public Sub DatabaseIsCreatedAtVersionTwoAndAcceptedAgain()
        ' With False the store starts without setup, so setup is still needed after the database
        ' is initialized here.
        Dim store As New Store(False)
        ' A fresh database passes schema validation, and a second initialization on it is
        ' accepted.
        store.Database.InitializeDatabase()
        Using connection = store.Database.OpenConnection()
            DatabaseManager.ValidateSchema(connection)
        End Using
        store.Database.InitializeDatabase()
        Assert.True(File.Exists(store.Paths.InitializedMarker))
        Assert.True(store.Authentication.NeedsSetup())
        ' Once the initialized marker exists, a missing database file counts as lost data.
        ' Initialization refuses and does not create an empty file in its place.
        File.Delete(store.Paths.DatabaseFile)
        Dim refused = Assert.Throws(Of UserFriendlyException)(Sub() store.Database.InitializeDatabase())
        Assert.Contains("기존 데이터베이스 파일이 없습니다", refused.Message)
        Assert.False(File.Exists(store.Paths.DatabaseFile))
    End Sub

    <Fact>
    Public Sub SetupLoginLockoutAndPasswordChange()
        Dim store As New Store()
        ' The store is already set up here, so running setup again is refused.
        Assert.False(store.Authentication.NeedsSetup())
        Assert.Throws(Of UserFriendlyException)(Sub() store.Authentication.Setup("또", "admin2", "관리자", "admin-pass"))
        Assert.Equal("ADMIN", store.Authentication.Login("admin", "admin-pass").RoleCode)
        ' After the change, the old password no longer signs in, and a change with the wrong
        ' current password is refused.
        store.Authentication.ChangeMyPassword("admin-pass", "new-pass1")
        Assert.Throws(Of UserFriendlyException)(Function() store.Authentication.Login("admin", "admin-pass"))
        Assert.Throws(Of UserFriendlyException)(Sub() store.Authentication.ChangeMyPassword("wrong-pass", "new-pass2"))
        ' After these bad passwords on top of the refused logins above, even the right password is
        ' refused with the lockout message.
        For i = 1 To 4
            Assert.Throws(Of UserFriendlyException)(Function() store.Authentication.Login("admin", "bad-pass"))
        Next
        Dim locked = Assert.Throws(Of UserFriendlyException)(Function() store.Authentication.Login("admin", "new-pass1"))
        Assert.Contains("잠겼습니다", locked.Message)
    End Sub

    <Fact>
    Public Sub CustomersAreSavedFoundArchivedAndRestored()
        Dim store As New Store()
        Dim id = store.AddCustomer("김고객")
        store.AddCustomer("박고객")
        ' The search matches one of the two customers, and the first customer saved holds code
        ' C000001.
        Dim found = store.Catalog.ReadList(CatalogList.Customers, "김", False)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("C000001", found.Rows(0)("고객번호"))
        Dim customer = store.Catalog.GetCustomer(id)
        customer.Memo = "VIP"
        store.Catalog.SaveCustomer(customer)
        ' Forcing the row version back to 1 after a save makes the next save of that copy fail as
        ' stale.
        Dim stale = store.Catalog.GetCustomer(id)
        stale.RowVersion = 1
        Assert.Throws(Of UserFriendlyException)(Function() store.Catalog.SaveCustomer(stale))
        Dim current = store.Catalog.GetCustomer(id)
        ' Archiving hides the customer from the normal list but not from the archived one.
        ' Archiving advances the row version by one, so the unarchive passes that new value.
        store.Catalog.SetArchived(CatalogList.Customers, id, current.RowVersion, True)
        Assert.Equal(0, store.Catalog.ReadList(CatalogList.Customers, "김", False).Rows.Count)
        Assert.Equal(1, store.Catalog.ReadList(CatalogList.Customers, "김", True).Rows.Count)
        store.Catalog.SetArchived(CatalogList.Customers, id, current.RowVersion + 1, False)
        Assert.Equal(1, store.Catalog.ReadList(CatalogList.Customers, "김", False).Rows.Count)
    End Sub

    <Fact>
    Public Sub ProductsAssetsAndStockKeepTheirHistory()
        Dim store As New Store()
        Dim camera = store.AddProduct("카메라", "SERIAL")
        Dim chair = store.AddProduct("의자", "QUANTITY")
        Assert.Equal(2, store.Catalog.ReadList(CatalogList.Products, "", False).Rows.Count)
        ' Serial numbers are unique per product, so a second SN-1 is refused.
        Dim assetId = store.AddAsset(camera, "SN-1")
        Assert.Throws(Of UserFriendlyException)(Function() store.AddAsset(camera, "SN-1"))
        Dim asset = store.Catalog.GetAsset(assetId)
        ' Moving the asset to repair needs a reason. The history then holds two rows, newest first
        ' with that reason, and the list shows the status by its display text.
        asset.AssetStatus = "REPAIR"
        Assert.Throws(Of UserFriendlyException)(Function() store.Catalog.SaveAsset(asset, ""))
        store.Catalog.SaveAsset(asset, "렌즈 수리")
        Dim history = store.Catalog.ReadAssetHistory(assetId)
        Assert.Equal(2, history.Rows.Count)
        Assert.Equal("렌즈 수리", history.Rows(0)("사유"))
        Assert.Equal("수리중", store.Catalog.ReadList(CatalogList.Assets, "SN-1", False).Rows(0)("상태"))

        ' 10 in and 3 damaged leaves 7, so taking out 8 would go below zero and is refused. A
        ' serial-tracked product takes no stock adjustments at all.
        store.Catalog.AdjustStock(chair, 10, "입고")
        store.Catalog.AdjustStock(chair, -3, "파손")
        Assert.Throws(Of UserFriendlyException)(Sub() store.Catalog.AdjustStock(chair, -8, "출고"))
        Assert.Throws(Of UserFriendlyException)(Sub() store.Catalog.AdjustStock(camera, 1, "입고"))
        Assert.Equal(7L, Convert.ToInt64(store.Catalog.ReadList(CatalogList.Stocks, "의자", False).Rows(0)("보유수량")))
        ' Each accepted adjustment is one history row, newest first, and its time column is text
        ' that DbTime can display.
        Dim moves = store.Catalog.ReadStockHistory(chair)
        Assert.Equal(2, moves.Rows.Count)
        Assert.Equal("파손", moves.Rows(0)("사유"))
        DbTime.ToLocalDisplay(Convert.ToString(moves.Rows(0)("처리일시")))

        ' Switching the stocked product to serial tracking is refused, and so is archiving it.
        Dim product = store.Catalog.GetProduct(chair)
        product.InventoryMode = "SERIAL"
        Assert.Throws(Of UserFriendlyException)(Function() store.Catalog.SaveProduct(product))
        Assert.Throws(Of UserFriendlyException)(Sub() store.Catalog.SetArchived(CatalogList.Products, chair, product.RowVersion, True))
    End Sub

    <Fact>
    Public Sub CategoriesAndPoliciesNeedAnAdministrator()
        Dim store As New Store()
        ' Saves a category and a weekly policy, and each is found by a name search.
        Dim categoryId = store.Catalog.SaveCategory(New Category With {.CategoryName = "촬영장비"})
        Dim policyId = store.Catalog.SavePolicy(New RentalPolicy With {.PolicyName = "주간 정책", .RentalUnit = "WEEK"})
        Assert.Equal(1, store.Catalog.ReadList(CatalogList.Categories, "촬영", False).Rows.Count)
        Assert.Equal(1, store.Catalog.ReadList(CatalogList.Policies, "주간", False).Rows.Count)
        ' Category names are unique, and a product cannot be saved under an inactive category.
        Assert.Throws(Of UserFriendlyException)(Function() store.Catalog.SaveCategory(New Category With {.CategoryName = "촬영장비"}))
        Dim category = store.Catalog.GetCategory(categoryId)
        category.IsActive = False
        store.Catalog.SaveCategory(category)
        Assert.Throws(Of UserFriendlyException)(Function() store.Catalog.SaveProduct(New Product With {.ProductName = "조명", .CategoryId = categoryId, .RentalPolicyId = policyId}))
        ' Staff may neither save categories nor read the audit list.
        store.SignInStaff()
        Assert.Throws(Of UserFriendlyException)(Function() store.Catalog.SaveCategory(New Category With {.CategoryName = "음향"}))
        Assert.Throws(Of UserFriendlyException)(Function() store.Catalog.ReadList(CatalogList.Audit, "", False))
    End Sub

    <Fact>
    Public Sub StaffAccountsSettingsAuditAndDashboard()
        Dim store As New Store()
        ' Login ids are unique. An empty password is accepted when editing an existing user.
        Dim staffId = store.Users.Save(New UserEdit With {.LoginId = "clerk", .UserName = "점원"}, "clerk-pass")
        Assert.Throws(Of UserFriendlyException)(Function() store.Users.Save(New UserEdit With {.LoginId = "clerk", .UserName = "중복"}, "clerk-pass"))
        Dim staff = store.Users.GetUser(staffId)
        staff.UserName = "점원2"
        store.Users.Save(staff, "")
        Assert.Equal(2, store.Users.ListUsers().Rows.Count)
        ' Changing the signed-in administrator's own role to staff is refused.
        Dim admin = store.Users.GetUser(store.Session.CurrentUser.Id)
        admin.RoleCode = "STAFF"
        Assert.Throws(Of UserFriendlyException)(Function() store.Users.Save(admin, ""))

        Dim company = store.Settings.Company()
        Assert.Equal("테스트 렌탈", company.CompanyName)
        company.Phone = "02-123-4567"
        store.Settings.SaveCompany(company)
        Assert.Equal("02-123-4567", store.Settings.Company().Phone)
        ' Backup settings read back as saved, and a retention of 0 is refused.
        store.Settings.SaveBackupSettings(False, 12)
        Assert.False(store.Settings.BackupOnExit())
        Assert.Equal(12, store.Settings.BackupRetention())
        Assert.Throws(Of UserFriendlyException)(Sub() store.Settings.SaveBackupSettings(True, 0))

        store.AddCustomer("김고객")
        Dim camera = store.AddProduct("카메라", "SERIAL")
        store.AddAsset(camera, "SN-9")
        Dim chair = store.AddProduct("의자", "QUANTITY")
        store.Catalog.AdjustStock(chair, 4, "입고")
        ' The company save leaves exactly one audit row matching the search, credited to the
        ' administrator.
        Dim audit = store.Catalog.ReadList(CatalogList.Audit, "업체 정보", False)
        Assert.Equal(1, audit.Rows.Count)
        Assert.Equal("관리자", audit.Rows(0)("담당자"))
        ' The dashboard counts what was added: one customer, two products, one asset that is still
        ' available, and four units in stock.
        Dim summary = store.Catalog.Dashboard()
        Assert.Equal(1L, summary.Customers)
        Assert.Equal(2L, summary.Products)
        Assert.Equal(1L, summary.Assets)
        Assert.Equal(1L, summary.AvailableAssets)
        Assert.Equal(4L, summary.QuantityStock)
    End Sub
End Class
