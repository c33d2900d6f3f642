' Guards and validates catalog operations before handing them to the catalog repository:
' customers, products, assets, categories, rental policies, stock adjustments, histories and the
' dashboard. Each method first asks the session for a signed-in user, or for an administrator for
' audit lists, categories, policies and archiving, and writes pass the returned actor id along.
' Save methods write normalised text back onto the object passed in before saving, so the caller's
' instance is changed even if the repository call then fails.
Imports RentalManager.Common
Imports RentalManager.Core.Contracts
Imports RentalManager.Core.Models

Namespace Services

Public NotInheritable Class CatalogService
    Private ReadOnly _repository As ICatalogRepository
    Private ReadOnly _session As SessionContext

    Public Sub New(repository As ICatalogRepository, session As SessionContext)
        _repository = repository
        _session = session
    End Sub

    Public Function ReadList(kind As CatalogList, keyword As String, includeArchived As Boolean) As DataTable
        ' Only the audit list needs administrator rights; every other list kind is open to any
        ' signed-in user.
        If kind = CatalogList.Audit Then _session.RequireAdministrator() Else _session.RequireUser()
        Return _repository.ReadList(kind, Validation.OptionalText(keyword, "검색어", 100), includeArchived)
    End Function

    Public Function GetCustomer(id As Long) As Customer
        _session.RequireUser()
        Return _repository.GetCustomer(id)
    End Function

    Public Function GetProduct(id As Long) As Product
        _session.RequireUser()
        Return _repository.GetProduct(id)
    End Function

    Public Function GetAsset(id As Long) As Asset
        _session.RequireUser()
        Return _repository.GetAsset(id)
    End Function

    Public Function GetCategory(id As Long) As Category
        _session.RequireUser()
        Return _repository.GetCategory(id)
    End Function

    Public Function GetPolicy(id As Long) As RentalPolicy
        _session.RequireUser()
        Return _repository.GetPolicy(id)
    End Function

    Public Function Lookups(kind As CatalogList, Optional inventoryMode As String = "") As List(Of LookupItem)
        _session.RequireUser()
        Return _repository.Lookups(kind, inventoryMode)
    End Function

    Public Function SaveCustomer(value As Customer) As Long
        Dim actor = _session.RequireUser()
        value.CustomerName = Validation.Required(value.CustomerName, "고객명", 120)
        ' CustomerType is only checked against the two codes, not reassigned like the text fields
        ' around it.
        Validation.Choice(value.CustomerType, "고객 구분", "PERSON", "BUSINESS")
        value.Mobile = Validation.OptionalText(value.Mobile, "휴대전화", 40)
        value.Phone = Validation.OptionalText(value.Phone, "전화번호", 40)
        value.Email = Validation.OptionalText(value.Email, "이메일", 200)
        ' The format check runs on the already normalised email, after the length-limited cleanup
        ' above.
        Validation.Email(value.Email)
        value.BusinessNumber = Validation.OptionalText(value.BusinessNumber, "사업자번호", 30)
        value.RepresentativeName = Validation.OptionalText(value.RepresentativeName, "대표자", 60)
        value.Address = Validation.OptionalText(value.Address, "주소", 400)
        value.Memo = Validation.OptionalText(value.Memo, "메모", 4000)
        Return _repository.SaveCustomer(value, actor)
    End Function

    Public Function SaveProduct(value As Product) As Long
        Dim actor = _session.RequireUser()
        value.ProductName = Validation.Required(value.ProductName, "상품명", 120)
        Validation.Choice(value.InventoryMode, "재고 방식", "SERIAL", "QUANTITY")
        Validation.Choice(value.DefaultRentalUnit, "렌탈 단위", "HOUR", "DAY", "WEEK", "MONTH")
        ' Both ids must be positive; the model defaults of 1 pass this check.
        If value.CategoryId <= 0 OrElse value.RentalPolicyId <= 0 Then Throw New UserFriendlyException("카테고리와 렌탈정책을 선택하세요.")
        value.Manufacturer = Validation.OptionalText(value.Manufacturer, "제조사", 100)
        value.ModelName = Validation.OptionalText(value.ModelName, "모델명", 100)
        value.Description = Validation.OptionalText(value.Description, "설명", 4000)
        Validation.Money(value.DefaultRentalPrice, "렌탈료")
        Validation.Money(value.DefaultDeposit, "보증금")
        Return _repository.SaveProduct(value, actor)
    End Function

    Public Function SaveAsset(value As Asset, reason As String) As Long
        Dim actor = _session.RequireUser()
        If value.ProductId <= 0 Then Throw New UserFriendlyException("상품을 선택하세요.")
        ' Status must be one of the eight listed codes; the optional reason below goes to the
        ' repository together with the asset.
        Validation.Choice(value.AssetStatus, "자산 상태", "AVAILABLE", "INSPECTION", "CLEANING", "REPAIR", "LOST", "DISPOSED", "SOLD", "DISABLED")
        value.SerialNumber = Validation.OptionalText(value.SerialNumber, "시리얼번호", 120)
        value.StorageLocation = Validation.OptionalText(value.StorageLocation, "보관 위치", 200)
        ' The purchase date stays text, limited to 10 characters, and is then checked as a
        ' date-only value.
        value.PurchaseDate = Validation.OptionalText(value.PurchaseDate, "구매일", 10)
        Validation.DateOnly(value.PurchaseDate)
        Validation.Money(value.PurchasePrice, "구매금액")
        value.Memo = Validation.OptionalText(value.Memo, "메모", 4000)
        reason = Validation.OptionalText(reason, "상태 변경 사유", 400)
        Return _repository.SaveAsset(value, reason, actor)
    End Function

    Public Function SaveCategory(value As Category) As Long
        Dim actor = _session.RequireAdministrator()
        value.CategoryName = Validation.Required(value.CategoryName, "카테고리명", 100)
        Return _repository.SaveCategory(value, actor)
    End Function

    Public Function SavePolicy(value As RentalPolicy) As Long
        Dim actor = _session.RequireAdministrator()
        value.PolicyName = Validation.Required(value.PolicyName, "정책명", 100)
        Validation.Choice(value.RentalUnit, "렌탈 단위", "HOUR", "DAY", "WEEK", "MONTH")
        ' Minimum duration counts units of the policy's rental unit; for example, 0 and 10,001 are
        ' refused while 1 and 10,000 pass.
        If value.MinimumDuration < 1 OrElse value.MinimumDuration > 10000 Then Throw New UserFriendlyException("최소 기간은 1~10,000 범위로 입력하세요.")
        Validation.Money(value.DefaultDepositAmount, "기본 보증금")
        Validation.Money(value.LateFeeAmount, "단위당 연체료")
        value.Terms = Validation.OptionalText(value.Terms, "약관", 8000)
        Return _repository.SavePolicy(value, actor)
    End Function

    Public Sub SetArchived(kind As CatalogList, id As Long, rowVersion As Long, archived As Boolean)
        ' The administrator check is evaluated as an argument, so it still runs before the
        ' repository call.
        _repository.SetArchived(kind, id, rowVersion, archived, _session.RequireAdministrator())
    End Sub

    Public Sub AdjustStock(productId As Long, delta As Integer, reason As String)
        Dim actor = _session.RequireUser()
        If productId <= 0 Then Throw New UserFriendlyException("수량 상품을 선택하세요.")
        ' Zero is refused since it changes nothing, and the one-million cap applies both ways:
        ' -1,000,000 passes, -1,000,001 does not.
        If delta = 0 OrElse delta < -1000000 OrElse delta > 1000000 Then _
            Throw New UserFriendlyException("증감 수량은 0을 제외한 -1,000,000~1,000,000 범위로 입력하세요.")
        ' Unlike the asset status reason, a stock adjustment reason is required.
        reason = Validation.Required(reason, "재고 조정 사유", 400)
        _repository.AdjustStock(productId, delta, reason, actor)
    End Sub

    ''' <summary>
    ''' History reads require only a signed-in user; no range check is made on the id here.
    ''' </summary>
    Public Function ReadStockHistory(productId As Long) As DataTable
        _session.RequireUser()
        Return _repository.ReadStockHistory(productId)
    End Function

    Public Function ReadAssetHistory(assetId As Long) As DataTable
        _session.RequireUser()
        Return _repository.ReadAssetHistory(assetId)
    End Function

    Public Function Dashboard() As DashboardSummary
        _session.RequireUser()
        Return _repository.ReadDashboard()
    End Function
End Class

End Namespace
