' Reads and writes the rental catalog (customers, products, serial-tracked assets, categories,
' rental policies and branch-1 quantity stock) in SQLite through DatabaseManager and the Sql
' helper. Read methods open a short-lived connection per call and return either display-ready
' DataTables with Korean column aliases, capped at 500 rows, or model objects filled from one row.
' Every write runs inside _database.InTransaction, so its checks, the change itself, any history
' row and the Sql.Audit entry commit or fail together. Updates use optimistic concurrency: each
' UPDATE matches the caller's RowVersion, bumps it by one, and passes the affected-row count to
' Sql.ExpectSingle.
Imports System.Data.SQLite
Imports RentalManager.Common
Imports RentalManager.Core
Imports RentalManager.Core.Contracts
Imports RentalManager.Core.Models
Imports RentalManager.Data.Database

Namespace Repositories
''' <summary>
''' Implements ICatalogRepository on top of one DatabaseManager; asset status changes and stock
''' adjustments also call RentalRepository checks so catalog edits cannot contradict open rentals.
''' </summary>
Public NotInheritable Class CatalogRepository
    Implements ICatalogRepository
    ''' <summary>
    ''' Source of every connection and transaction; the class keeps no other state between calls.
    ''' </summary>
    Private ReadOnly _database As DatabaseManager
    Public Sub New(database As DatabaseManager)
        _database = database
    End Sub

    ''' <summary>
    ''' Picks one fixed SQL text per list kind, turns the keyword into an escaped LIKE pattern, and
    ''' returns at most 500 rows, highest Id first except for categories and policies, which are in
    ''' ascending Id order. Id and RowVersion come first so a caller can open or save the selected
    ''' row.
    ''' </summary>
    Public Function ReadList(kind As CatalogList, keyword As String, includeArchived As Boolean) As DataTable Implements ICatalogRepository.ReadList
        Dim query As String
        Select Case kind
            Case CatalogList.Customers
                ' @all=1 includes archived customers; otherwise only IsDeleted=0 rows. The keyword
                ' is matched against name, code and mobile number.
                query = "SELECT Id,RowVersion,IsDeleted AS Archived,CustomerCode AS 고객번호,CustomerName AS 고객명,CASE CustomerType WHEN 'PERSON' THEN '개인' ELSE '사업자' END AS 구분,Mobile AS 휴대전화,Phone AS 전화,Email AS 이메일,CASE IsDeleted WHEN 0 THEN '사용' ELSE '보관' END AS 상태 FROM Customers WHERE (@all=1 OR IsDeleted=0) AND (CustomerName LIKE @q ESCAPE '\' OR CustomerCode LIKE @q ESCAPE '\' OR Mobile LIKE @q ESCAPE '\') ORDER BY Id DESC LIMIT 500"
            Case CatalogList.Products
                ' Inner join on Categories, so a product whose CategoryId has no category row is
                ' not listed. The status column checks IsDeleted before IsActive, so an archived
                ' product shows as archived even if it is still active.
                query = "SELECT p.Id,p.RowVersion,p.IsDeleted AS Archived,p.ProductCode AS 상품번호,p.ProductName AS 상품명,c.CategoryName AS 카테고리,CASE p.InventoryMode WHEN 'SERIAL' THEN '개별자산' ELSE '수량' END AS 재고방식,CASE p.DefaultRentalUnit WHEN 'HOUR' THEN '시간' WHEN 'DAY' THEN '일' WHEN 'WEEK' THEN '주' ELSE '월' END AS 렌탈단위,p.DefaultRentalPrice AS 렌탈료,p.DefaultDeposit AS 보증금,CASE WHEN p.IsDeleted=1 THEN '보관' WHEN p.IsActive=1 THEN '사용' ELSE '중지' END AS 상태 FROM Products p JOIN Categories c ON c.Id=p.CategoryId WHERE (@all=1 OR p.IsDeleted=0) AND (p.ProductName LIKE @q ESCAPE '\' OR p.ProductCode LIKE @q ESCAPE '\' OR p.ModelName LIKE @q ESCAPE '\') ORDER BY p.Id DESC LIMIT 500"
            Case CatalogList.Assets
                ' Assets have no archive flag here: includeArchived has no effect and there is no
                ' Archived column.
                query = "SELECT a.Id,a.RowVersion,a.AssetCode AS 자산번호,p.ProductName AS 상품명,a.SerialNumber AS 시리얼번호,CASE a.AssetStatus WHEN 'AVAILABLE' THEN '대여가능' WHEN 'RENTED' THEN '대여중' WHEN 'INSPECTION' THEN '점검중' WHEN 'CLEANING' THEN '세척중' WHEN 'REPAIR' THEN '수리중' WHEN 'LOST' THEN '분실' WHEN 'DISPOSED' THEN '폐기' WHEN 'SOLD' THEN '판매완료' ELSE '사용중지' END AS 상태,a.StorageLocation AS 보관위치,a.PurchaseDate AS 구매일,a.PurchasePrice AS 구매금액 FROM Assets a JOIN Products p ON p.Id=a.ProductId WHERE (p.ProductName LIKE @q ESCAPE '\' OR a.AssetCode LIKE @q ESCAPE '\' OR a.SerialNumber LIKE @q ESCAPE '\') ORDER BY a.Id DESC LIMIT 500"
            Case CatalogList.Categories
                ' Categories and policies are filtered by name only and ignore includeArchived.
                query = "SELECT Id,RowVersion,CategoryName AS 카테고리명,CASE IsActive WHEN 1 THEN '사용' ELSE '중지' END AS 상태 FROM Categories WHERE CategoryName LIKE @q ESCAPE '\' ORDER BY Id LIMIT 500"
            Case CatalogList.Policies
                query = "SELECT Id,RowVersion,PolicyName AS 정책명,CASE RentalUnit WHEN 'HOUR' THEN '시간' WHEN 'DAY' THEN '일' WHEN 'WEEK' THEN '주' ELSE '월' END AS 렌탈단위,MinimumDuration AS 최소기간,DefaultDepositAmount AS 기본보증금,LateFeeAmount AS 단위당연체료,CASE IsActive WHEN 1 THEN '사용' ELSE '중지' END AS 상태 FROM RentalPolicies WHERE PolicyName LIKE @q ESCAPE '\' ORDER BY Id LIMIT 500"
            Case CatalogList.Stocks
                ' Id is the product Id, not the stock row's, while RowVersion is the ProductStocks
                ' row's. Only branch 1, QUANTITY-mode, non-archived products that have a stock row
                ' appear; SaveProduct creates that row on insert.
                query = "SELECT p.Id,s.RowVersion,p.ProductCode AS 상품번호,p.ProductName AS 상품명,s.StockQty AS 보유수량,CASE p.IsActive WHEN 1 THEN '사용' ELSE '중지' END AS 상태,s.UpdatedAt AS 변경일시 FROM Products p JOIN ProductStocks s ON s.ProductId=p.Id AND s.BranchId=1 WHERE p.IsDeleted=0 AND p.InventoryMode='QUANTITY' AND (p.ProductName LIKE @q ESCAPE '\' OR p.ProductCode LIKE @q ESCAPE '\') ORDER BY p.Id DESC LIMIT 500"
            Case CatalogList.Audit
                ' LEFT JOIN keeps entries with no matching user and shows a fallback name for
                ' them. Such rows can still match through Description or EntityType, because the
                ' LIKE on a NULL UserName never matches.
                query = "SELECT a.Id,a.CreatedAt AS 처리일시,COALESCE(u.UserName,'시스템') AS 담당자,a.ActionType AS 작업,a.EntityType AS 대상,a.EntityId AS 대상번호,a.Description AS 내용 FROM AuditLogs a LEFT JOIN Users u ON u.Id=a.UserId WHERE (a.Description LIKE @q ESCAPE '\' OR a.EntityType LIKE @q ESCAPE '\' OR u.UserName LIKE @q ESCAPE '\') ORDER BY a.Id DESC LIMIT 500"
            Case Else
                ' Any other list kind is a programming error, not a user error, hence a plain
                ' argument exception.
                Throw New ArgumentOutOfRangeException(NameOf(kind))
        End Select

        ' Escapes the LIKE wildcards and the escape character itself, so the keyword is matched
        ' literally as a substring. Example: 50%_a\b becomes %50\%\_a\\b%. The backslash is
        ' replaced first so the escapes added afterwards are not doubled. An empty keyword gives
        ' %% and matches every non-null value; a Nothing keyword throws.
        Dim pattern = "%" & keyword.Replace("\", "\\").Replace("%", "\%").Replace("_", "\_") & "%"
        Using connection = _database.OpenConnection()
            ' @all is passed to every query, including the ones that do not reference it.
            ' Returning inside Using disposes the connection only after the table has been filled.
            Return Sql.Table(connection, Nothing, query, "@q", pattern, "@all", If(includeArchived, 1, 0))
        End Using
    End Function

    ''' <summary>
    ''' Loads one full row by primary key for the Get methods. A missing Id becomes a
    ''' UserFriendlyException rather than an empty object. The returned DataRow stays readable after
    ''' the connection closes because it belongs to the filled DataTable.
    ''' </summary>
    Private Function FindRow(tableName As String, id As Long) As DataRow
        Using connection = _database.OpenConnection()
            ' tableName is concatenated into the SQL; every caller in this class passes a fixed
            ' literal table name.
            Dim table = Sql.Table(connection, Nothing, "SELECT * FROM " & tableName & " WHERE Id=@id", "@id", id)
            If table.Rows.Count = 0 Then Throw New UserFriendlyException("선택한 데이터를 찾을 수 없습니다.")
            Return table.Rows(0)
        End Using
    End Function

    ''' <summary>
    ''' Copies the columns one by one into a Customer. The RowVersion read here is what SaveCustomer
    ''' and SetArchived later compare against to detect concurrent edits.
    ''' </summary>
    Public Function GetCustomer(id As Long) As Customer Implements ICatalogRepository.GetCustomer
        Dim row = FindRow("Customers", id)
        Return New Customer With {.Id = Sql.Number(row, "Id"), .RowVersion = Sql.Number(row, "RowVersion"), .CustomerCode = Sql.Text(row, "CustomerCode"), .CustomerType = Sql.Text(row, "CustomerType"), .CustomerName = Sql.Text(row, "CustomerName"), .Mobile = Sql.Text(row, "Mobile"), .Phone = Sql.Text(row, "Phone"), .Email = Sql.Text(row, "Email"), .BusinessNumber = Sql.Text(row, "BusinessNumber"), .RepresentativeName = Sql.Text(row, "RepresentativeName"), .Address = Sql.Text(row, "Address"), .Memo = Sql.Text(row, "Memo"), .IsDeleted = Sql.Flag(row, "IsDeleted")}
    End Function

    ''' <summary>
    ''' Product mapping; InventoryMode is loaded so SaveProduct can later reject an attempt to
    ''' change it.
    ''' </summary>
    Public Function GetProduct(id As Long) As Product Implements ICatalogRepository.GetProduct
        Dim row = FindRow("Products", id)
        Return New Product With {.Id = Sql.Number(row, "Id"), .RowVersion = Sql.Number(row, "RowVersion"), .ProductCode = Sql.Text(row, "ProductCode"), .ProductName = Sql.Text(row, "ProductName"), .CategoryId = Sql.Number(row, "CategoryId"), .RentalPolicyId = Sql.Number(row, "RentalPolicyId"), .InventoryMode = Sql.Text(row, "InventoryMode"), .Manufacturer = Sql.Text(row, "Manufacturer"), .ModelName = Sql.Text(row, "ModelName"), .DefaultRentalUnit = Sql.Text(row, "DefaultRentalUnit"), .DefaultRentalPrice = Sql.Number(row, "DefaultRentalPrice"), .DefaultDeposit = Sql.Number(row, "DefaultDeposit"), .Description = Sql.Text(row, "Description"), .IsActive = Sql.Flag(row, "IsActive"), .IsDeleted = Sql.Flag(row, "IsDeleted")}
    End Function

    ''' <summary>
    ''' Asset mapping; ProductId and the current AssetStatus are what SaveAsset later validates the
    ''' edit against.
    ''' </summary>
    Public Function GetAsset(id As Long) As Asset Implements ICatalogRepository.GetAsset
        Dim row = FindRow("Assets", id)
        Return New Asset With {.Id = Sql.Number(row, "Id"), .RowVersion = Sql.Number(row, "RowVersion"), .AssetCode = Sql.Text(row, "AssetCode"), .ProductId = Sql.Number(row, "ProductId"), .BranchId = Sql.Number(row, "BranchId"), .SerialNumber = Sql.Text(row, "SerialNumber"), .AssetStatus = Sql.Text(row, "AssetStatus"), .StorageLocation = Sql.Text(row, "StorageLocation"), .PurchaseDate = Sql.Text(row, "PurchaseDate"), .PurchasePrice = Sql.Number(row, "PurchasePrice"), .Memo = Sql.Text(row, "Memo")}
    End Function

    ''' <summary>
    ''' Category mapping with its active flag and RowVersion.
    ''' </summary>
    Public Function GetCategory(id As Long) As Category Implements ICatalogRepository.GetCategory
        Dim row = FindRow("Categories", id)
        Return New Category With {.Id = Sql.Number(row, "Id"), .RowVersion = Sql.Number(row, "RowVersion"), .CategoryName = Sql.Text(row, "CategoryName"), .IsActive = Sql.Flag(row, "IsActive")}
    End Function

    ''' <summary>
    ''' CInt throws OverflowException if a stored MinimumDuration is outside the Int32 range.
    ''' </summary>
    Public Function GetPolicy(id As Long) As RentalPolicy Implements ICatalogRepository.GetPolicy
        Dim row = FindRow("RentalPolicies", id)
        Return New RentalPolicy With {.Id = Sql.Number(row, "Id"), .RowVersion = Sql.Number(row, "RowVersion"), .PolicyName = Sql.Text(row, "PolicyName"), .RentalUnit = Sql.Text(row, "RentalUnit"), .MinimumDuration = CInt(Sql.Number(row, "MinimumDuration")), .DefaultDepositAmount = Sql.Number(row, "DefaultDepositAmount"), .LateFeeAmount = Sql.Number(row, "LateFeeAmount"), .Terms = Sql.Text(row, "Terms"), .IsActive = Sql.Flag(row, "IsActive")}
    End Function

    ''' <summary>
    ''' Builds id/name pairs for pickers. Customers and products exclude archived rows, while
    ''' categories and policies list inactive entries with a suffix appended instead of hiding them.
    ''' </summary>
    Public Function Lookups(kind As CatalogList, Optional inventoryMode As String = "") As List(Of LookupItem) Implements ICatalogRepository.Lookups
        Dim query As String
        Select Case kind
            ' Customers are ordered by name; the display name is the code and the name joined by
            ' two spaces.
            Case CatalogList.Customers : query = "SELECT Id,CustomerCode || '  ' || CustomerName AS Name FROM Customers WHERE IsDeleted=0 ORDER BY CustomerName"
            Case CatalogList.Categories : query = "SELECT Id,CategoryName || CASE IsActive WHEN 0 THEN ' (사용중지)' ELSE '' END AS Name FROM Categories ORDER BY Id"
            Case CatalogList.Policies : query = "SELECT Id,PolicyName || CASE IsActive WHEN 0 THEN ' (사용중지)' ELSE '' END AS Name FROM RentalPolicies ORDER BY Id"
            ' An empty inventoryMode lists products of both modes; SERIAL or QUANTITY restricts
            ' the list, for example when choosing a product for a new asset.
            Case CatalogList.Products : query = "SELECT Id,ProductCode || '  ' || ProductName || CASE IsActive WHEN 0 THEN ' (사용중지)' ELSE '' END AS Name FROM Products WHERE IsDeleted=0 AND (@mode='' OR InventoryMode=@mode) ORDER BY ProductName"
            Case Else : Throw New ArgumentOutOfRangeException(NameOf(kind))
        End Select
        Using connection = _database.OpenConnection()
            ' @mode is bound for every kind, even though only the product query reads it.
            Dim table = Sql.Table(connection, Nothing, query, "@mode", inventoryMode)
            Dim items As New List(Of LookupItem)()
            For Each row As DataRow In table.Rows
                items.Add(New LookupItem With {.Id = Sql.Number(row, "Id"), .Name = Sql.Text(row, "Name")})
            Next
            Return items
        End Using
    End Function

    ''' <summary>
    ''' Id 0 inserts a new customer with a generated code; any other Id updates the existing row
    ''' under a RowVersion check. Returns the customer's Id in both cases.
    ''' </summary>
    Public Function SaveCustomer(value As Customer, actorId As Long) As Long Implements ICatalogRepository.SaveCustomer
        Return _database.InTransaction(Function(connection, transaction)
                                           Dim id = value.Id
                                           ' Alternating parameter name and value pairs shared by
                                           ' the INSERT and UPDATE statements.
                                           Dim values = {"@type", value.CustomerType, "@name", value.CustomerName, "@mobile", value.Mobile, "@phone", value.Phone, "@email", value.Email, "@business", value.BusinessNumber, "@rep", value.RepresentativeName, "@address", value.Address, "@memo", value.Memo, "@id", id, "@v", value.RowVersion, "@t", DbTime.UtcText()}
                                           If id = 0 Then
                                               Dim inserted As New List(Of Object)(values)
                                               ' The customer code is generated only on insert,
                                               ' inside the same transaction, from the C prefix;
                                               ' updates never touch CustomerCode.
                                               inserted.AddRange({"@code", Sql.NextCode(connection, transaction, "C")})
                                               Sql.Execute(connection, transaction, "INSERT INTO Customers(CustomerCode,CustomerType,CustomerName,Mobile,Phone,Email,BusinessNumber,RepresentativeName,Address,Memo) VALUES(@code,@type,@name,@mobile,@phone,@email,@business,@rep,@address,@memo)", inserted.ToArray())
                                               ' last_insert_rowid is read on the same connection
                                               ' right after the INSERT, so it returns this
                                               ' customer's new Id.
                                               id = Convert.ToInt64(Sql.Scalar(connection, transaction, "SELECT last_insert_rowid()"))
                                           Else
                                               ' IsDeleted=0 in the WHERE means an archived
                                               ' customer matches zero rows and cannot be edited
                                               ' until it is unarchived.
                                               Sql.ExpectSingle(Sql.Execute(connection, transaction, "UPDATE Customers SET CustomerType=@type,CustomerName=@name,Mobile=@mobile,Phone=@phone,Email=@email,BusinessNumber=@business,RepresentativeName=@rep,Address=@address,Memo=@memo,RowVersion=RowVersion+1,UpdatedAt=@t WHERE Id=@id AND RowVersion=@v AND IsDeleted=0", values))
                                           End If
                                           ' value.Id is tested instead of id because id has
                                           ' already been replaced by the new row's Id on insert.
                                           Sql.Audit(connection, transaction, actorId, If(value.Id = 0, "CREATE", "UPDATE"), "CUSTOMER", id, "고객 정보 저장")
                                           Return id
                                       End Function)
    End Function

    ''' <summary>
    ''' Checks that the chosen category and policy are active, then inserts or updates. On insert it
    ''' also creates the stock row; on update it keeps the inventory mode fixed and may block
    ''' deactivation.
    ''' </summary>
    Public Function SaveProduct(value As Product, actorId As Long) As Long Implements ICatalogRepository.SaveProduct
        Return _database.InTransaction(Function(connection, transaction)
                                           Dim id = value.Id
                                           ' COUNT must be exactly 1, so a missing or inactive
                                           ' category is rejected before any write happens.
                                           If Convert.ToInt64(Sql.Scalar(connection, transaction, "SELECT COUNT(*) FROM Categories WHERE Id=@id AND IsActive=1", "@id", value.CategoryId)) <> 1 Then Throw New UserFriendlyException("사용 중인 카테고리를 선택하세요.")
                                           If Convert.ToInt64(Sql.Scalar(connection, transaction, "SELECT COUNT(*) FROM RentalPolicies WHERE Id=@id AND IsActive=1", "@id", value.RentalPolicyId)) <> 1 Then Throw New UserFriendlyException("사용 중인 렌탈정책을 선택하세요.")
                                           Dim values = {"@name", value.ProductName, "@category", value.CategoryId, "@policy", value.RentalPolicyId, "@mode", value.InventoryMode, "@maker", value.Manufacturer, "@model", value.ModelName, "@unit", value.DefaultRentalUnit, "@price", value.DefaultRentalPrice, "@deposit", value.DefaultDeposit, "@description", value.Description, "@active", If(value.IsActive, 1, 0), "@id", id, "@v", value.RowVersion, "@t", DbTime.UtcText()}
                                           If id = 0 Then
                                               Dim inserted As New List(Of Object)(values)
                                               inserted.AddRange({"@code", Sql.NextCode(connection, transaction, "P")})
                                               Sql.Execute(connection, transaction, "INSERT INTO Products(ProductCode,ProductName,CategoryId,RentalPolicyId,InventoryMode,Manufacturer,ModelName,DefaultRentalUnit,DefaultRentalPrice,DefaultDeposit,Description,IsActive) VALUES(@code,@name,@category,@policy,@mode,@maker,@model,@unit,@price,@deposit,@description,@active)", inserted.ToArray())
                                               id = Convert.ToInt64(Sql.Scalar(connection, transaction, "SELECT last_insert_rowid()"))
                                               ' Only QUANTITY products get a branch-1 stock row
                                               ' starting at 0; ReadList's stock view and
                                               ' AdjustStock both depend on that row existing.
                                               If value.InventoryMode = "QUANTITY" Then Sql.Execute(connection, transaction, "INSERT INTO ProductStocks(ProductId,BranchId,StockQty) VALUES(@id,1,0)", "@id", id)
                                           Else
                                               ' The mode is re-read from the database because the
                                               ' UPDATE below does not set InventoryMode, and a
                                               ' changed value would otherwise be silently ignored.
                                               Dim existingMode = Convert.ToString(Sql.Scalar(connection, transaction, "SELECT InventoryMode FROM Products WHERE Id=@id", "@id", id))
                                               If existingMode <> value.InventoryMode Then Throw New UserFriendlyException("등록 후에는 재고 관리 방식을 변경할 수 없습니다. 다른 상품으로 등록하세요.")
                                               ' A product can only be deactivated while none of
                                               ' its rental lines belong to RESERVED or CONTRACTED
                                               ' orders; saving while it stays active skips this
                                               ' count.
                                               If Not value.IsActive AndAlso Convert.ToInt64(Sql.Scalar(connection, transaction, "SELECT COUNT(*) FROM RentalLines l JOIN RentalOrders o ON o.Id=l.OrderId WHERE l.ProductId=@id AND o.Status IN('RESERVED','CONTRACTED')", "@id", id)) > 0 Then Throw New UserFriendlyException("예약/확정 계약에 연결된 상품은 사용 중지할 수 없습니다. 예약을 먼저 처리하세요.")
                                               ' Archived products match zero rows here, as with
                                               ' customers.
                                               Sql.ExpectSingle(Sql.Execute(connection, transaction, "UPDATE Products SET ProductName=@name,CategoryId=@category,RentalPolicyId=@policy,Manufacturer=@maker,ModelName=@model,DefaultRentalUnit=@unit,DefaultRentalPrice=@price,DefaultDeposit=@deposit,Description=@description,IsActive=@active,RowVersion=RowVersion+1,UpdatedAt=@t WHERE Id=@id AND RowVersion=@v AND IsDeleted=0", values))
                                           End If
                                           Sql.Audit(connection, transaction, actorId, If(value.Id = 0, "CREATE", "UPDATE"), "PRODUCT", id, "상품 정보 저장")
                                           Return id
                                       End Function)
    End Function

    ''' <summary>
    ''' Inserts or updates a serial-tracked asset and records a status-history row whenever the
    ''' status changes. Existing assets are checked in order: version, product unchanged, not
    ''' rented, rental rules, reason present.
    ''' </summary>
    Public Function SaveAsset(value As Asset, reason As String, actorId As Long) As Long Implements ICatalogRepository.SaveAsset
        Return _database.InTransaction(Function(connection, transaction)
                                           Dim id = value.Id
                                           Dim productInfo = Sql.Table(connection, transaction, "SELECT InventoryMode,IsActive,IsDeleted FROM Products WHERE Id=@id", "@id", value.ProductId)
                                           ' The product must exist, be SERIAL-mode and not
                                           ' archived. An inactive product passes this test, so
                                           ' existing assets of a deactivated product remain
                                           ' editable.
                                           If productInfo.Rows.Count = 0 OrElse Sql.Text(productInfo.Rows(0), "InventoryMode") <> "SERIAL" OrElse Sql.Flag(productInfo.Rows(0), "IsDeleted") Then Throw New UserFriendlyException("보관되지 않은 개별 자산 관리 상품을 선택하세요.")
                                           ' New assets additionally require an active product.
                                           If id = 0 AndAlso Not Sql.Flag(productInfo.Rows(0), "IsActive") Then Throw New UserFriendlyException("사용 중지 상품에는 자산을 추가할 수 없습니다.")
                                           ' Stays empty for new assets, which makes the
                                           ' status-change test below true for any non-empty
                                           ' initial status.
                                           Dim previousStatus = ""
                                           If id > 0 Then
                                               ' Filtering on RowVersion makes a stale edit fail
                                               ' here, before any other rule is evaluated.
                                               Dim existing = Sql.Table(connection, transaction, "SELECT ProductId,AssetStatus FROM Assets WHERE Id=@id AND RowVersion=@v", "@id", id, "@v", value.RowVersion)
                                               If existing.Rows.Count <> 1 Then Throw New UserFriendlyException("자산 정보가 변경되었습니다. 다시 조회하세요.")
                                               ' The product link is fixed after registration; the
                                               ' UPDATE below never sets ProductId.
                                               If Sql.Number(existing.Rows(0), "ProductId") <> value.ProductId Then Throw New UserFriendlyException("등록된 자산의 상품은 변경할 수 없습니다.")
                                               previousStatus = Sql.Text(existing.Rows(0), "AssetStatus")
                                               ' Rented assets change status only through the
                                               ' return workflow, so they are rejected before the
                                               ' rental checks run.
                                               If previousStatus = "RENTED" Then Throw New UserFriendlyException("대여 중 자산은 반납 업무에서 처리해야 합니다.")
                                               ' Lets the rental side veto the new status for this
                                               ' asset before anything is written.
                                               RentalRepository.EnsureAssetChange(connection, transaction, id, value.AssetStatus)
                                               ' A reason is required only when an existing asset's
                                               ' status actually changes; other edits may leave it
                                               ' blank.
                                               If previousStatus <> value.AssetStatus AndAlso String.IsNullOrWhiteSpace(reason) Then Throw New UserFriendlyException("자산 상태 변경 사유를 입력하세요.")
                                           End If
                                           ' Empty serial numbers and purchase dates are stored as
                                           ' NULL instead of empty text.
                                           Dim values = {"@product", value.ProductId, "@serial", Sql.EmptyToNull(value.SerialNumber), "@status", value.AssetStatus, "@location", value.StorageLocation, "@date", Sql.EmptyToNull(value.PurchaseDate), "@price", value.PurchasePrice, "@memo", value.Memo, "@id", id, "@v", value.RowVersion, "@t", DbTime.UtcText()}
                                           If id = 0 Then
                                               Dim inserted As New List(Of Object)(values)
                                               inserted.AddRange({"@code", Sql.NextCode(connection, transaction, "A")})
                                               ' New assets are always placed in branch 1, with a
                                               ' code generated from the A prefix.
                                               Sql.Execute(connection, transaction, "INSERT INTO Assets(ProductId,BranchId,AssetCode,SerialNumber,AssetStatus,StorageLocation,PurchaseDate,PurchasePrice,Memo) VALUES(@product,1,@code,@serial,@status,@location,@date,@price,@memo)", inserted.ToArray())
                                               id = Convert.ToInt64(Sql.Scalar(connection, transaction, "SELECT last_insert_rowid()"))
                                           Else
                                               Sql.ExpectSingle(Sql.Execute(connection, transaction, "UPDATE Assets SET SerialNumber=@serial,AssetStatus=@status,StorageLocation=@location,PurchaseDate=@date,PurchasePrice=@price,Memo=@memo,RowVersion=RowVersion+1,UpdatedAt=@t WHERE Id=@id AND RowVersion=@v", values))
                                           End If
                                           ' For a new asset the old status is stored as NULL and
                                           ' the reason is a fixed text instead of the caller's
                                           ' reason.
                                           If previousStatus <> value.AssetStatus Then
                                               Sql.Execute(connection, transaction, "INSERT INTO AssetStatusHistory(AssetId,PreviousStatus,NewStatus,Reason,UserId) VALUES(@id,@old,@new,@why,@user)", "@id", id, "@old", Sql.EmptyToNull(previousStatus), "@new", value.AssetStatus, "@why", If(value.Id = 0, "최초 등록", reason), "@user", actorId)
                                           End If
                                           ' When the status changes, the audit text appends both
                                           ' codes, for example AVAILABLE -> REPAIR.
                                           Sql.Audit(connection, transaction, actorId, If(value.Id = 0, "CREATE", "UPDATE"), "ASSET", id, "자산 정보 저장" & If(previousStatus <> value.AssetStatus, " / 상태: " & previousStatus & " -> " & value.AssetStatus, ""))
                                           Return id
                                       End Function)
    End Function

    ''' <summary>
    ''' Categories have no code or archive flag; insert sets name and active flag, and update is
    ''' guarded only by RowVersion.
    ''' </summary>
    Public Function SaveCategory(value As Category, actorId As Long) As Long Implements ICatalogRepository.SaveCategory
        Return _database.InTransaction(Function(connection, transaction)
                                           Dim id = value.Id
                                           If id = 0 Then
                                               Sql.Execute(connection, transaction, "INSERT INTO Categories(CategoryName,IsActive) VALUES(@n,@a)", "@n", value.CategoryName, "@a", If(value.IsActive, 1, 0))
                                               id = Convert.ToInt64(Sql.Scalar(connection, transaction, "SELECT last_insert_rowid()"))
                                           Else
                                               ' There is no IsDeleted filter, because categories
                                               ' are deactivated through IsActive instead.
                                               Sql.ExpectSingle(Sql.Execute(connection, transaction, "UPDATE Categories SET CategoryName=@n,IsActive=@a,UpdatedAt=@t,RowVersion=RowVersion+1 WHERE Id=@id AND RowVersion=@v", "@n", value.CategoryName, "@a", If(value.IsActive, 1, 0), "@t", DbTime.UtcText(), "@id", id, "@v", value.RowVersion))
                                           End If
                                           Sql.Audit(connection, transaction, actorId, If(value.Id = 0, "CREATE", "UPDATE"), "CATEGORY", id, "카테고리 저장")
                                           Return id
                                       End Function)
    End Function

    ''' <summary>
    ''' Saves a rental policy from one shared parameter set. Units, durations and amounts are
    ''' written as given, without range checks in this method.
    ''' </summary>
    Public Function SavePolicy(value As RentalPolicy, actorId As Long) As Long Implements ICatalogRepository.SavePolicy
        Return _database.InTransaction(Function(connection, transaction)
                                           Dim id = value.Id
                                           Dim values = {"@n", value.PolicyName, "@unit", value.RentalUnit, "@duration", value.MinimumDuration, "@deposit", value.DefaultDepositAmount, "@late", value.LateFeeAmount, "@terms", value.Terms, "@active", If(value.IsActive, 1, 0), "@t", DbTime.UtcText(), "@id", id, "@v", value.RowVersion}
                                           If id = 0 Then
                                               Sql.Execute(connection, transaction, "INSERT INTO RentalPolicies(PolicyName,RentalUnit,MinimumDuration,DefaultDepositAmount,LateFeeAmount,Terms,IsActive) VALUES(@n,@unit,@duration,@deposit,@late,@terms,@active)", values)
                                               id = Convert.ToInt64(Sql.Scalar(connection, transaction, "SELECT last_insert_rowid()"))
                                           Else
                                               Sql.ExpectSingle(Sql.Execute(connection, transaction, "UPDATE RentalPolicies SET PolicyName=@n,RentalUnit=@unit,MinimumDuration=@duration,DefaultDepositAmount=@deposit,LateFeeAmount=@late,Terms=@terms,IsActive=@active,UpdatedAt=@t,RowVersion=RowVersion+1 WHERE Id=@id AND RowVersion=@v", values))
                                           End If
                                           Sql.Audit(connection, transaction, actorId, If(value.Id = 0, "CREATE", "UPDATE"), "POLICY", id, "렌탈정책 저장")
                                           Return id
                                       End Function)
    End Function

    ''' <summary>
    ''' Only customers and products can be archived; any other kind raises a UserFriendlyException.
    ''' The same statement both archives and restores, depending on archived.
    ''' </summary>
    Public Sub SetArchived(kind As CatalogList, id As Long, rowVersion As Long, archived As Boolean, actorId As Long) Implements ICatalogRepository.SetArchived
        _database.InTransaction(Function(connection, transaction)
                                    Dim table As String
                                    Select Case kind
                                        Case CatalogList.Customers : table = "Customers"
                                        Case CatalogList.Products
                                            table = "Products"
                                            ' Restoring skips these checks; archiving a product
                                            ' requires that it has no assets and a total stock of
                                            ' zero.
                                            If archived Then
                                                Dim assetCount = Convert.ToInt64(Sql.Scalar(connection, transaction, "SELECT COUNT(*) FROM Assets WHERE ProductId=@id", "@id", id))
                                                ' COALESCE turns a product with no stock rows into 0
                                                ' instead of NULL.
                                                Dim stockQty = Convert.ToInt64(Sql.Scalar(connection, transaction, "SELECT COALESCE(SUM(StockQty),0) FROM ProductStocks WHERE ProductId=@id", "@id", id))
                                                ' Example: a QUANTITY product holding 3 units is
                                                ' refused, and the message points the user to
                                                ' deactivation instead.
                                                If assetCount > 0 OrElse stockQty > 0 Then Throw New UserFriendlyException("자산 또는 수량 재고가 남아 있는 상품은 보관할 수 없습니다. 상품 사용 중지 기능을 이용하세요.")
                                            End If
                                        Case Else : Throw New UserFriendlyException("이 목록에서는 보관 처리할 수 없습니다.")
                                    End Select
                                    ' The table name comes from the Select above, so only
                                    ' Customers or Products can reach this statement.
                                    Sql.ExpectSingle(Sql.Execute(connection, transaction, "UPDATE " & table & " SET IsDeleted=@a,RowVersion=RowVersion+1,UpdatedAt=@t WHERE Id=@id AND RowVersion=@v", "@a", If(archived, 1, 0), "@t", DbTime.UtcText(), "@id", id, "@v", rowVersion))
                                    ' The entity type logged is the table name, such as Products,
                                    ' unlike the uppercase names the Save methods log.
                                    Sql.Audit(connection, transaction, actorId, If(archived, "ARCHIVE", "UNARCHIVE"), table, id, If(archived, "보관 처리", "보관 해제"))
                                    ' InTransaction takes a function, so a dummy value is
                                    ' returned.
                                    Return True
                                End Function)
    End Sub

    ''' <summary>
    ''' Adds delta to the branch-1 quantity of an active, non-archived QUANTITY product, then
    ''' records a stock movement and an audit entry in the same transaction.
    ''' </summary>
    Public Sub AdjustStock(productId As Long, delta As Integer, reason As String, actorId As Long) Implements ICatalogRepository.AdjustStock
        _database.InTransaction(Function(connection, transaction)
                                    ' Any product that fails one of these conditions, or lacks its
                                    ' stock row, yields zero rows and is rejected.
                                    Dim stock = Sql.Table(connection, transaction, "SELECT s.StockQty,s.RowVersion FROM ProductStocks s JOIN Products p ON p.Id=s.ProductId WHERE s.ProductId=@id AND s.BranchId=1 AND p.InventoryMode='QUANTITY' AND p.IsDeleted=0 AND p.IsActive=1", "@id", productId)
                                    If stock.Rows.Count <> 1 Then Throw New UserFriendlyException("사용 중인 수량 관리 상품을 선택하세요.")
                                    Dim oldQty = Sql.Number(stock.Rows(0), "StockQty")
                                    Dim newQty = oldQty + delta
                                    ' Example: 5 units with a delta of -7 gives -2 and is refused;
                                    ' 999,998 plus 5 gives 1,000,003 and is also refused.
                                    If newQty < 0 OrElse newQty > 1000000 Then Throw New UserFriendlyException("조정 후 재고가 0~1,000,000개 범위를 벗어납니다.")
                                    ' The rental side checks the proposed quantity before the
                                    ' stock is changed.
                                    RentalRepository.EnsureStockAdjustment(connection, transaction, productId, newQty)
                                    ' Reuses the RowVersion read above, so a concurrent adjustment
                                    ' makes this update match zero rows.
                                    Sql.ExpectSingle(Sql.Execute(connection, transaction, "UPDATE ProductStocks SET StockQty=@n,RowVersion=RowVersion+1,UpdatedAt=@t WHERE ProductId=@id AND BranchId=1 AND RowVersion=@v", "@n", newQty, "@t", DbTime.UtcText(), "@id", productId, "@v", Sql.Number(stock.Rows(0), "RowVersion")))
                                    ' Each movement stores the old quantity, the new quantity and
                                    ' the delta, so the history can be read back as a ledger.
                                    Sql.Execute(connection, transaction, "INSERT INTO StockMovements(ProductId,BranchId,Delta,OldQty,NewQty,Reason,UserId) VALUES(@id,1,@delta,@old,@new,@reason,@user)", "@id", productId, "@delta", delta, "@old", oldQty, "@new", newQty, "@reason", reason, "@user", actorId)
                                    Sql.Audit(connection, transaction, actorId, "STOCK_ADJUST", "PRODUCT", productId, "수량 재고 " & oldQty.ToString() & " -> " & newQty.ToString())
                                    Return True
                                End Function)
    End Sub

    ''' <summary>
    ''' Up to 500 movements for one product, newest first. The inner join to Users omits any
    ''' movement whose UserId has no matching user.
    ''' </summary>
    Public Function ReadStockHistory(productId As Long) As DataTable Implements ICatalogRepository.ReadStockHistory
        Using connection = _database.OpenConnection()
            Return Sql.Table(connection, Nothing, "SELECT m.CreatedAt AS 처리일시,m.Delta AS 증감,m.OldQty AS 이전수량,m.NewQty AS 이후수량,m.Reason AS 사유,u.UserName AS 담당자 FROM StockMovements m JOIN Users u ON u.Id=m.UserId WHERE m.ProductId=@id ORDER BY m.Id DESC LIMIT 500", "@id", productId)
        End Using
    End Function

    ''' <summary>
    ''' The LEFT JOIN keeps history rows without a matching user, with an empty name column.
    ''' </summary>
    Public Function ReadAssetHistory(assetId As Long) As DataTable Implements ICatalogRepository.ReadAssetHistory
        Using connection = _database.OpenConnection()
            Return Sql.Table(connection, Nothing, "SELECT h.ChangedAt AS 변경일시,h.PreviousStatus AS 이전상태,h.NewStatus AS 이후상태,h.Reason AS 사유,u.UserName AS 담당자 FROM AssetStatusHistory h LEFT JOIN Users u ON u.Id=h.UserId WHERE h.AssetId=@id ORDER BY h.Id DESC LIMIT 500", "@id", assetId)
        End Using
    End Function

    ''' <summary>
    ''' Six separate counts on one connection. Assets counts all rows, AvailableAssets only
    ''' AVAILABLE assets of active, non-archived products, and ServiceAssets those under inspection,
    ''' cleaning or repair. QuantityStock sums the stock of all non-archived products, across every
    ''' branch.
    ''' </summary>
    Public Function ReadDashboard() As DashboardSummary Implements ICatalogRepository.ReadDashboard
        Using connection = _database.OpenConnection()
            Return New DashboardSummary With {.Customers = Convert.ToInt64(Sql.Scalar(connection, Nothing, "SELECT COUNT(*) FROM Customers WHERE IsDeleted=0")), .Products = Convert.ToInt64(Sql.Scalar(connection, Nothing, "SELECT COUNT(*) FROM Products WHERE IsDeleted=0")), .Assets = Convert.ToInt64(Sql.Scalar(connection, Nothing, "SELECT COUNT(*) FROM Assets")), .AvailableAssets = Convert.ToInt64(Sql.Scalar(connection, Nothing, "SELECT COUNT(*) FROM Assets a JOIN Products p ON p.Id=a.ProductId WHERE a.AssetStatus='AVAILABLE' AND p.IsActive=1 AND p.IsDeleted=0")), .ServiceAssets = Convert.ToInt64(Sql.Scalar(connection, Nothing, "SELECT COUNT(*) FROM Assets WHERE AssetStatus IN('INSPECTION','CLEANING','REPAIR')")), .QuantityStock = Convert.ToInt64(Sql.Scalar(connection, Nothing, "SELECT COALESCE(SUM(s.StockQty),0) FROM ProductStocks s JOIN Products p ON p.Id=s.ProductId WHERE p.IsDeleted=0"))}
        End Using
    End Function
End Class
End Namespace
