' Builds and shows modal edit dialogs for customers, products, physical assets, categories, rental
' policies, quantity stock changes, users, company settings and the signed-in user's password.
' Most editors load a record from the service layer, or start a blank one when the id is 0. They
' add labelled controls to an EditFormBase, pre-filled from that record, and wire small local
' actions that refresh hints or field visibility when a selection changes. Saving is handed to the
' form as SaveAsyncAction, which copies control values back onto the record and runs the service
' call through Task.Run. The editor functions return True only when ShowDialog reports OK;
' ChangePassword returns nothing.
Imports RentalManager.App.UI
Imports RentalManager.Common
Imports RentalManager.Core
Imports RentalManager.Core.Models

Namespace Forms
    Public NotInheritable Class Editors
        ''' <summary>
        ''' Service facade shared by every editor; Catalog, Users, Settings and Authentication are
        ''' reached through it for loads, lookups and saves.
        ''' </summary>
        Private ReadOnly _services As AppServices

        Public Sub New(services As AppServices)
            _services = services
        End Sub

        ''' <summary>
        ''' Rental unit options shared by the product and policy editors. A fresh array is built on
        ''' each call, and the keys HOUR, DAY, WEEK and MONTH are what ChoiceKey hands back and what
        ''' is stored on the record.
        ''' </summary>
        Private Shared Function Units() As OptionItem()
            Return {New OptionItem("HOUR", "시간"), New OptionItem("DAY", "일"), New OptionItem("WEEK", "주"), New OptionItem("MONTH", "월")}
        End Function

        ''' <summary>
        ''' Opens the customer editor; id 0 means a new customer, and any other id loads the stored
        ''' one.
        ''' </summary>
        Public Function Customer(owner As IWin32Window, id As Long) As Boolean
            Dim current As Customer = If(id = 0L, New Customer(), _services.Catalog.GetCustomer(id))
            ' Archived customers are refused before any form is built, so the user must unarchive
            ' first; the exception carries the message meant for display.
            If current.IsDeleted Then Throw New UserFriendlyException("보관된 고객입니다. 먼저 보관을 해제하세요.")

            Using form As New EditFormBase(If(id = 0L, "새 고객 등록", "고객 정보 수정"), "이름만 입력해도 등록할 수 있습니다. 연락처를 함께 기록하면 나중에 쉽게 찾을 수 있어요.", "저장")
                form.AddSection("기본 정보")
                Dim typeCombo = form.AddChoice("고객 구분 *", New OptionItem() {New OptionItem("PERSON", "개인"), New OptionItem("BUSINESS", "사업자")}, current.CustomerType)
                Dim nameTextBox = form.AddText("고객명 *", current.CustomerName, 120)
                Dim mobileTextBox = form.AddText("휴대전화", current.Mobile, 40)
                form.SetHint(mobileTextBox, "예: 010-1234-5678 · '-' 없이 입력해도 됩니다.")
                Dim businessNumberTextBox = form.AddText("사업자번호", current.BusinessNumber, 30)
                Dim representativeTextBox = form.AddText("대표자", current.RepresentativeName, 60)
                ' Shows the business number and representative fields only when the type key is
                ' BUSINESS, and switches the name hint between a company name and a person's name.
                Dim updateCustomerMode As Action =
                    Sub()
                        Dim businessMode As Boolean = EditFormBase.ChoiceKey(typeCombo) = "BUSINESS"
                        form.SetFieldVisible(businessNumberTextBox, businessMode)
                        form.SetFieldVisible(representativeTextBox, businessMode)
                        form.SetHint(nameTextBox, If(businessMode, "거래처의 회사명 또는 상호를 입력하세요.", "고객 이름을 입력하세요."))
                    End Sub
                AddHandler typeCombo.SelectedIndexChanged, Sub() updateCustomerMode()
                ' Called once right away so the initial layout matches the loaded type, not only
                ' after the first selection change.
                updateCustomerMode()
                form.AddSection("추가 정보 (선택)", "지금 입력하지 않아도 나중에 추가할 수 있습니다.", True, True)
                Dim phoneTextBox = form.AddText("전화번호", current.Phone, 40)
                Dim emailTextBox = form.AddText("이메일", current.Email, 200)
                ' Email is checked on its trimmed text, so surrounding spaces do not fail
                ' validation.
                form.SetValidationAction(emailTextBox, Sub() Validation.Email(emailTextBox.Text.Trim()))
                Dim addressTextBox = form.AddText("주소", current.Address, 400)
                Dim memoTextBox = form.AddText("메모", current.Memo, 4000, True)
                ' The customer code control is not kept in a variable and its text is never copied
                ' back; for a new customer it shows a note that the code is generated on save.
                form.AddText("고객번호", If(id = 0L, "저장하면 자동으로 생성됩니다.", current.CustomerCode), 200, False, False, True)
                ' Control values are read only when this delegate runs, not when the form is
                ' built. The hidden business fields are copied as well, so a person-type customer
                ' still keeps whatever text they hold.
                form.SaveAsyncAction =
                    Async Function()
                        current.CustomerType = EditFormBase.ChoiceKey(typeCombo)
                        current.CustomerName = nameTextBox.Text
                        current.Mobile = mobileTextBox.Text
                        current.Phone = phoneTextBox.Text
                        current.Email = emailTextBox.Text
                        current.BusinessNumber = businessNumberTextBox.Text
                        current.RepresentativeName = representativeTextBox.Text
                        current.Address = addressTextBox.Text
                        current.Memo = memoTextBox.Text
                        ' The catalog save runs on a worker thread via Task.Run; current is
                        ' updated first, so the same instance is handed to SaveCustomer.
                        Await Task.Run(Function() _services.Catalog.SaveCustomer(current))
                    End Function
                ' ShowDialog blocks until the form closes; only an OK result counts as a change
                ' for the caller.
                Return form.ShowDialog(owner) = DialogResult.OK
            End Using
        End Function

        ''' <summary>
        ''' Public product editor; new products start in the SERIAL inventory mode.
        ''' </summary>
        Public Function Product(owner As IWin32Window, id As Long) As Boolean
            Return ProductWithMode(owner, id, "SERIAL")
        End Function

        ''' <summary>
        ''' Shared by Product and EnsureProducts. preferredMode only seeds the mode of a new
        ''' product, while an existing product keeps its stored mode.
        ''' </summary>
        Private Function ProductWithMode(owner As IWin32Window, id As Long, preferredMode As String) As Boolean
            Dim current As Product = If(id <> 0L, _services.Catalog.GetProduct(id), New Product() With {.InventoryMode = preferredMode})
            If current.IsDeleted Then Throw New UserFriendlyException("보관된 상품입니다. 먼저 보관을 해제하세요.")

            Using form As New EditFormBase(If(id = 0L, "새 상품 등록", "상품 정보 수정"), "상품은 모델·종류입니다. 실제 물건이나 보유수량은 상품을 저장한 다음 등록합니다.", "저장")
                form.AddSection("어떤 상품인가요?")
                Dim nameTextBox = form.AddText("상품명 *", current.ProductName, 120)
                form.SetHint(nameTextBox, "예: 소니 A7 IV · 냉온 정수기 · 접이식 의자")
                Dim categoryCombo = form.AddLookup("상품 분류 *", _services.Catalog.Lookups(CatalogList.Categories, ""), current.CategoryId)
                Dim modeCombo = form.AddChoice("재고 관리 방식 *",
                                            New OptionItem() {New OptionItem("SERIAL", "물건마다 따로 관리 (개별 자산)"), New OptionItem("QUANTITY", "같은 물건을 수량으로 관리")},
                                            current.InventoryMode)
                ' The inventory mode can be picked only while creating; on edit the combo is
                ' disabled, matching the hint that the mode cannot change after saving.
                modeCombo.Enabled = id = 0L
                Dim updateProductMode As Action =
                    Sub()
                        Dim serialMode = EditFormBase.ChoiceKey(modeCombo) = "SERIAL"
                        ' The first hint line depends on the mode, per-item tracking with history
                        ' for SERIAL or a held quantity for QUANTITY, followed by a fixed line
                        ' saying the mode is locked once saved.
                        form.SetHint(modeCombo, (If(serialMode,
                                                   "카메라·정수기처럼 한 대씩 번호와 이력을 관리합니다.",
                                                   "의자·행사 물품처럼 같은 종류의 보유수량을 관리합니다.")) & Environment.NewLine & "저장한 후에는 관리 방식을 변경할 수 없습니다.")
                    End Sub
                AddHandler modeCombo.SelectedIndexChanged, Sub() updateProductMode()
                updateProductMode()
                form.AddSection("기본 요금", "아직 요금이 정해지지 않았다면 0원으로 저장해도 됩니다.")
                Dim unitCombo = form.AddChoice("렌탈 단위 *", Units(), current.DefaultRentalUnit)
                Dim rentalPriceInput = form.AddMoney("렌탈료 (원)", current.DefaultRentalPrice)
                ' Uses the combo's display text rather than its key, so with DAY selected the hint
                ' describes a price per one day.
                Dim updatePriceHint As Action =
                    Sub() form.SetHint(rentalPriceInput, "선택한 단위 1" & unitCombo.Text & " 기준 금액입니다. 계약 청구 기능은 아직 제공되지 않습니다.")
                AddHandler unitCombo.SelectedIndexChanged, Sub() updatePriceHint()
                updatePriceHint()
                Dim depositInput = form.AddMoney("보증금 (원)", current.DefaultDeposit)
                form.AddSection("추가 정보 (선택)", "제조사, 모델명, 정책과 사용 여부를 설정합니다.", True, True)
                Dim manufacturerTextBox = form.AddText("제조사", current.Manufacturer, 100)
                Dim modelTextBox = form.AddText("모델명", current.ModelName, 100)
                Dim policyCombo = form.AddLookup("렌탈정책 *", _services.Catalog.Lookups(CatalogList.Policies, ""), current.RentalPolicyId)
                Dim activeCheck = form.AddCheck("상품 사용", current.IsActive)
                Dim memoTextBox = form.AddText("설명", current.Description, 4000, True)
                form.AddText("상품번호", If(id = 0L, "저장하면 자동으로 생성됩니다.", current.ProductCode), 200, False, False, True)
                form.SaveAsyncAction =
                    Async Function()
                        current.ProductName = nameTextBox.Text
                        current.CategoryId = EditFormBase.LookupId(categoryCombo)
                        current.RentalPolicyId = EditFormBase.LookupId(policyCombo)
                        current.InventoryMode = EditFormBase.ChoiceKey(modeCombo)
                        current.Manufacturer = manufacturerTextBox.Text
                        current.ModelName = modelTextBox.Text
                        current.DefaultRentalUnit = EditFormBase.ChoiceKey(unitCombo)
                        ' Money inputs hold Decimal values; ToInt64 drops any fractional part
                        ' toward zero, so prices are stored as whole won.
                        current.DefaultRentalPrice = Decimal.ToInt64(rentalPriceInput.Value)
                        current.DefaultDeposit = Decimal.ToInt64(depositInput.Value)
                        current.IsActive = activeCheck.Checked
                        current.Description = memoTextBox.Text
                        Await Task.Run(Function() _services.Catalog.SaveProduct(current))
                    End Function
                Return form.ShowDialog(owner) = DialogResult.OK
            End Using
        End Function

        ''' <summary>
        ''' Returns product lookups for the given inventory mode. When none exist, it asks whether
        ''' to create one now; on Yes it opens the product editor preset to that mode and reloads
        ''' the list only if that editor saved. Callers treat an empty result as a cancel.
        ''' </summary>
        Private Function EnsureProducts(owner As IWin32Window, inventoryMode As String) As List(Of LookupItem)
            Dim products = _services.Catalog.Lookups(CatalogList.Products, inventoryMode)
            If products.Count > 0 Then Return products

            Dim modeText = If(inventoryMode = "SERIAL", "개별 자산 관리", "수량 관리")
            Dim answer = MessageBox.Show(owner, $"{modeText} 방식으로 등록된 상품이 아직 없습니다.{Environment.NewLine}지금 상품을 등록하고 이 작업을 계속할까요?", "상품부터 등록해 주세요", MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            ' On any answer other than Yes the still-empty list is returned, and the caller stops.
            If answer <> System.Windows.Forms.DialogResult.Yes Then Return products

            If ProductWithMode(owner, 0L, inventoryMode) Then products = _services.Catalog.Lookups(CatalogList.Products, inventoryMode)
            Return products
        End Function

        ''' <summary>
        ''' Asset editor for SERIAL products. Even when editing, at least one SERIAL product must
        ''' exist, otherwise it returns False without showing a form.
        ''' </summary>
        Public Function Asset(owner As IWin32Window, id As Long) As Boolean
            Dim currentId = id
            Dim current As Asset = If(currentId = 0L, New Asset(), _services.Catalog.GetAsset(currentId))
            Dim products = EnsureProducts(owner, "SERIAL")
            If products.Count = 0 Then Return False

            Using form As New EditFormBase(If(currentId = 0L, "실물 자산 등록", "실물 자산 수정"), "같은 상품이 여러 대라면 각각 등록합니다. 자산번호는 자동으로 만들어집니다.", "저장")
                form.AddSection("물건 정보")
                Dim productCombo = form.AddLookup("상품 *", products, current.ProductId)
                ' The product of an existing asset cannot be changed; only new assets choose it.
                productCombo.Enabled = currentId = 0L
                Dim serialTextBox = form.AddText("시리얼번호", current.SerialNumber, 120)
                form.SetHint(serialTextBox, "제품에 적힌 제조사 번호입니다. 번호가 없으면 비워두세요.")
                Dim locationTextBox = form.AddText("보관 위치", current.StorageLocation, 200)
                form.SetHint(locationTextBox, "예: 본점 진열대 A-2 · 창고 1층")
                Dim statusCombo = form.AddChoice("현재 상태 *",
                                                 New OptionItem() {New OptionItem("AVAILABLE", "대여가능"), New OptionItem("INSPECTION", "점검중"), New OptionItem("CLEANING", "세척중"), New OptionItem("REPAIR", "수리중"),
                                                                   New OptionItem("LOST", "분실"), New OptionItem("DISPOSED", "폐기"), New OptionItem("SOLD", "판매완료"), New OptionItem("DISABLED", "사용중지")},
                                                 current.AssetStatus)
                ' Captured before any edits, so the reason field can compare the chosen status
                ' against the loaded one.
                Dim originalAssetStatus = current.AssetStatus
                Dim reasonTextBox = form.AddText("상태 변경 사유 *", "", 400)
                ' The reason field appears only when editing an existing asset whose chosen status
                ' differs from the loaded one. For example, AVAILABLE changed to REPAIR shows it,
                ' and switching back to AVAILABLE hides it again.
                Dim updateStatusReason As Action =
                    Sub() form.SetFieldVisible(reasonTextBox, currentId <> 0L AndAlso EditFormBase.ChoiceKey(statusCombo) <> originalAssetStatus)
                AddHandler statusCombo.SelectedIndexChanged, Sub() updateStatusReason()
                updateStatusReason()
                form.AddSection("구매 정보와 메모 (선택)", "관리 이력과 구매 원가가 필요할 때 기록하세요.", True, True)
                Dim purchaseDatePicker As DateTimePicker = Nothing
                Dim purchaseDateText As TextBox = Nothing
                Dim purchaseValue As Date
                ' A stored date that parses as yyyy-MM-dd but falls outside the DateTimePicker
                ' range cannot be shown in the picker, so it goes into a plain text box validated
                ' as a date. Empty or unparsable values fall to the picker branch.
                If Date.TryParseExact(current.PurchaseDate, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, purchaseValue) AndAlso
                    (purchaseValue < DateTimePicker.MinimumDateTime OrElse purchaseValue > DateTimePicker.MaximumDateTime) Then
                    purchaseDateText = form.AddText("구매일", current.PurchaseDate, 10)
                    form.SetHint(purchaseDateText, "날짜 선택기 범위를 벗어난 기존 날짜입니다. yyyy-MM-dd 형식으로 수정하거나 비워두세요.")
                    form.SetValidationAction(purchaseDateText, Sub() Validation.DateOnly(purchaseDateText.Text))
                Else
                    purchaseDatePicker = form.AddDate("구매일", current.PurchaseDate)
                End If
                Dim purchasePriceInput = form.AddMoney("구매금액 (원)", current.PurchasePrice)
                Dim memoTextBox = form.AddText("메모", current.Memo, 4000, True)
                form.AddText("자산번호", If(currentId = 0L, "저장하면 자동으로 생성됩니다.", current.AssetCode), 200, False, False, True)
                form.SaveAsyncAction =
                     Async Function()
                         current.ProductId = EditFormBase.LookupId(productCombo)
                         current.SerialNumber = serialTextBox.Text
                         current.AssetStatus = EditFormBase.ChoiceKey(statusCombo)
                         current.StorageLocation = locationTextBox.Text
                         ' Exactly one of the two date controls exists. The text box path stores
                         ' its raw text, while the picker stores its formatted value when checked
                         ' and an empty string otherwise.
                         If purchaseDateText IsNot Nothing Then
                             current.PurchaseDate = purchaseDateText.Text
                         Else
                             current.PurchaseDate = If(purchaseDatePicker.Checked, purchaseDatePicker.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), "")
                         End If
                         current.PurchasePrice = Decimal.ToInt64(purchasePriceInput.Value)
                         current.Memo = memoTextBox.Text
                         ' The reason text is read on the UI thread and passed along with the
                         ' asset, even when the field is hidden and still empty.
                         Dim note = reasonTextBox.Text
                         Await Task.Run(Function() _services.Catalog.SaveAsset(current, note))
                     End Function
                Return form.ShowDialog(owner) = DialogResult.OK
            End Using
        End Function

        ''' <summary>
        ''' Category editor with a fixed dialog size; only the name and the active flag are edited.
        ''' </summary>
        Public Function Category(owner As IWin32Window, id As Long) As Boolean
            Dim current As Category = If(id = 0L, New Category(), _services.Catalog.GetCategory(id))
            Using form As New EditFormBase("카테고리 설정", "사용 중지된 카테고리는 새 상품에 선택할 수 없습니다.", "저장")
                form.ClientSize = New Size(660, 450)
                Dim nameTextBox = form.AddText("카테고리명 *", current.CategoryName, 100)
                Dim activeCheck = form.AddCheck("사용 여부", current.IsActive)
                form.SaveAsyncAction = Async Function()
                                           current.CategoryName = nameTextBox.Text
                                           current.IsActive = activeCheck.Checked
                                           Await Task.Run(Function() _services.Catalog.SaveCategory(current))
                                       End Function
                Return form.ShowDialog(owner) = DialogResult.OK
            End Using
        End Function

        ''' <summary>
        ''' Rental policy editor; the number input bounds the minimum duration to 1 through 10000.
        ''' </summary>
        Public Function Policy(owner As IWin32Window, id As Long) As Boolean
            Dim current As RentalPolicy = If(id = 0L, New RentalPolicy(), _services.Catalog.GetPolicy(id))
            Using form As New EditFormBase("렌탈정책 설정", "이번 버전에서는 정책을 저장합니다. 계약 요금 계산·월 청구는 다음 단계에 연결됩니다.", "저장")
                Dim nameTextBox = form.AddText("정책명 *", current.PolicyName, 100)
                Dim unitCombo = form.AddChoice("렌탈 단위 *", Units(), current.RentalUnit)
                Dim durationInput = form.AddNumber("최소 기간", current.MinimumDuration, 1, 10000)
                Dim depositInput = form.AddMoney("기본 보증금 (원)", current.DefaultDepositAmount)
                Dim lateFeeInput = form.AddMoney("단위당 연체료 (원)", current.LateFeeAmount)
                Dim activeCheck = form.AddCheck("사용 여부", current.IsActive)
                Dim termsTextBox = form.AddText("약관 / 안내", current.Terms, 8000, True)
                form.SaveAsyncAction = Async Function()
                                           current.PolicyName = nameTextBox.Text
                                           current.RentalUnit = EditFormBase.ChoiceKey(unitCombo)
                                           ' Duration is stored as Int32 and the amounts as Int64,
                                           ' each converted from the Decimal value of its input.
                                           current.MinimumDuration = Decimal.ToInt32(durationInput.Value)
                                           current.DefaultDepositAmount = Decimal.ToInt64(depositInput.Value)
                                           current.LateFeeAmount = Decimal.ToInt64(lateFeeInput.Value)
                                           current.IsActive = activeCheck.Checked
                                           current.Terms = termsTextBox.Text
                                           Await Task.Run(Function() _services.Catalog.SavePolicy(current))
                                       End Function
                Return form.ShowDialog(owner) = DialogResult.OK
            End Using
        End Function

        ''' <summary>
        ''' Quantity stock adjustment for QUANTITY products; productId preselects a product. No
        ''' record is loaded: the dialog records a signed change together with a reason.
        ''' </summary>
        Public Function Stock(owner As IWin32Window, productId As Long) As Boolean
            Dim products = EnsureProducts(owner, "QUANTITY")
            If products.Count = 0 Then Return False

            Using form As New EditFormBase("수량 재고 입고·차감", "음수 기호를 입력할 필요가 없습니다. 처리 방식과 수량을 선택하세요.", "재고 처리")
                form.ClientSize = New Size(680, 650)
                Dim productCombo = form.AddLookup("수량 상품 *", products, productId)
                Dim directionCombo = form.AddChoice("처리 방식 *",
                                                    {New OptionItem("IN", "입고 · 재고를 늘려요"), New OptionItem("OUT", "차감 · 재고를 줄여요")},
                                                    "IN")
                Dim quantityInput = form.AddNumber("처리할 수량 *", 1, 1, 1000000)
                ' Rebuilds the hint from the direction and the current quantity, formatted with
                ' thousands separators; for OUT it also warns that taking more than is held will
                ' not save.
                Dim updateQuantityHint As Action =
                    Sub()
                        form.SetHint(quantityInput,
                                    $"{If(EditFormBase.ChoiceKey(directionCombo) = "IN", "선택한 상품에 ", "선택한 상품에서 ")}{quantityInput.Value:N0}{If(EditFormBase.ChoiceKey(directionCombo) = "IN", "개를 더합니다.", "개를 뺍니다. 보유수량보다 많으면 저장되지 않습니다.")}")
                    End Sub
                AddHandler directionCombo.SelectedIndexChanged, Sub() updateQuantityHint()
                ' Both the direction and the quantity trigger the refresh, so the number in the
                ' hint follows the input.
                AddHandler quantityInput.ValueChanged, Sub() updateQuantityHint()
                updateQuantityHint()
                Dim reasonTextBox = form.AddText("처리 사유 *", "", 400, True)
                form.SetHint(reasonTextBox, "예: 새 물품 10개 구매 · 재고 실사 중 파손 2개 제외")
                form.SaveAsyncAction =
                     Async Function()
                         Dim selectedProductId = EditFormBase.LookupId(productCombo)
                         ' The user always enters a positive amount and the direction supplies the
                         ' sign, so 5 with OUT becomes a delta of -5, and 5 with IN becomes +5.
                         Dim delta = Decimal.ToInt32(quantityInput.Value) * If(EditFormBase.ChoiceKey(directionCombo) = "IN", 1, -1)
                         Dim reason = reasonTextBox.Text
                         Await Task.Run(Sub() _services.Catalog.AdjustStock(selectedProductId, delta, reason))
                     End Function
                Return form.ShowDialog(owner) = DialogResult.OK
            End Using
        End Function

        ''' <summary>
        ''' User editor. For id 0 a password is required; for an existing user the password rules
        ''' are skipped when both password boxes are left empty.
        ''' </summary>
        Public Function User(owner As IWin32Window, id As Long) As Boolean
            Dim currentId = id
            Dim current As UserEdit = If(currentId = 0L, New UserEdit(), _services.Users.GetUser(currentId))
            Using form As New EditFormBase("사용자 설정", "비밀번호는 공백 없이 6~32자로 입력하세요." & Environment.NewLine &
                                           "기존 사용자 수정 시 두 비밀번호 칸을 모두 비워두면 기존 비밀번호를 유지합니다.", "저장")
                Dim loginTextBox = form.AddText("아이디 *", current.LoginId, 40)
                form.SetValidationAction(loginTextBox, Sub() Validation.Login(loginTextBox.Text))
                Dim userNameTextBox = form.AddText("이름 *", current.UserName, 60)
                Dim roleCombo = form.AddChoice("권한 *", {New OptionItem("ADMIN", "관리자"), New OptionItem("STAFF", "직원")}, current.RoleCode)
                Dim activeCheck = form.AddCheck("로그인 허용", current.IsActive)
                Dim passwordTextBox = form.AddText("새 비밀번호", "", 0, False, True)
                Dim confirmTextBox = form.AddText("비밀번호 확인", "", 0, False, True)
                form.SetHint(passwordTextBox, If(currentId = 0L, "비밀번호는 공백 없이 6~32자로 입력하세요.", "변경하지 않으려면 두 비밀번호 칸을 모두 비워두세요."))
                ' Password rules apply for a new user, or when either box holds text.
                form.SetValidationAction(passwordTextBox, Sub() If currentId = 0L OrElse passwordTextBox.Text <> String.Empty OrElse confirmTextBox.Text <> String.Empty Then PasswordHasher.ValidatePassword(passwordTextBox.Text, "새 비밀번호"))
                form.SetValidationAction(confirmTextBox, Sub() If currentId = 0L OrElse passwordTextBox.Text <> String.Empty OrElse confirmTextBox.Text <> String.Empty Then PasswordHasher.ValidatePasswordConfirmation(passwordTextBox.Text, confirmTextBox.Text, "새 비밀번호"))
                form.SaveAsyncAction =
                     Async Function()
                         current.LoginId = loginTextBox.Text
                         current.UserName = userNameTextBox.Text
                         current.RoleCode = EditFormBase.ChoiceKey(roleCombo)
                         current.IsActive = activeCheck.Checked
                         Dim password = passwordTextBox.Text
                         ' The confirmation is checked again inside the save, keyed on the
                         ' record's own Id, before the service call.
                         If current.Id = 0L OrElse password <> String.Empty OrElse confirmTextBox.Text <> String.Empty Then PasswordHasher.ValidatePasswordConfirmation(password, confirmTextBox.Text, "새 비밀번호")
                         ' The password is passed exactly as typed, which is an empty string when
                         ' both boxes were left blank.
                         Await Task.Run(Sub() _services.Users.Save(current, password))
                         ' The boxes are cleared only after the save call returns; if it throws,
                         ' these lines are not reached.
                         passwordTextBox.Clear()
                         confirmTextBox.Clear()
                     End Function
                Return form.ShowDialog(owner) = DialogResult.OK
            End Using
        End Function

        ''' <summary>
        ''' Edits the single company settings record; there is no id, and the record is always
        ''' loaded from Settings.
        ''' </summary>
        Public Function Company(owner As IWin32Window) As Boolean
            Dim current = _services.Settings.Company()
            Using form As New EditFormBase("업체 정보", "한 PC에서 사용하는 업체 정보를 설정합니다. 지점 공동 접속 기능은 포함하지 않습니다.", "저장")
                Dim companyNameTextBox = form.AddText("업체명 *", current.CompanyName, 120)
                Dim businessNumberTextBox = form.AddText("사업자번호", current.BusinessNumber, 30)
                Dim representativeTextBox = form.AddText("대표자", current.RepresentativeName, 60)
                Dim phoneTextBox = form.AddText("전화번호", current.Phone, 40)
                Dim emailTextBox = form.AddText("이메일", current.Email, 200)
                Dim addressTextBox = form.AddText("주소", current.Address, 400)
                form.SaveAsyncAction = Async Function()
                                           current.CompanyName = companyNameTextBox.Text
                                           current.BusinessNumber = businessNumberTextBox.Text
                                           current.RepresentativeName = representativeTextBox.Text
                                           current.Phone = phoneTextBox.Text
                                           current.Email = emailTextBox.Text
                                           current.Address = addressTextBox.Text
                                           Await Task.Run(Sub() _services.Settings.SaveCompany(current))
                                       End Function
                Return form.ShowDialog(owner) = DialogResult.OK
            End Using
        End Function

        ''' <summary>
        ''' Changes the signed-in user's password. Unlike the other editors it returns nothing, so
        ''' the dialog outcome is not reported to the caller.
        ''' </summary>
        Public Sub ChangePassword(owner As IWin32Window)
            Using form As New EditFormBase("내 비밀번호 변경", "현재 비밀번호를 확인한 뒤 새 비밀번호를 저장합니다." & Environment.NewLine & "비밀번호는 공백 없이 6~32자로 입력하세요.", "변경")
                form.ClientSize = New Size(680, 600)
                Dim currentTextBox = form.AddText("현재 비밀번호 *", "", 128, False, True)
                Dim newTextBox = form.AddText("새 비밀번호 *", "", 0, False, True)
                Dim confirmTextBox = form.AddText("비밀번호 확인 *", "", 0, False, True)
                form.SetHint(newTextBox, "비밀번호는 공백 없이 6~32자로 입력하세요.")
                form.SetValidationAction(newTextBox, Sub() PasswordHasher.ValidatePassword(newTextBox.Text, "새 비밀번호"))
                form.SetValidationAction(confirmTextBox, Sub() PasswordHasher.ValidatePasswordConfirmation(newTextBox.Text, confirmTextBox.Text, "새 비밀번호"))
                form.SaveAsyncAction = Async Function()
                                           Dim currentPassword = currentTextBox.Text
                                           Dim newPassword = newTextBox.Text
                                           ' The current password box has no validation action, so
                                           ' emptiness is checked here, and the confirmation is
                                           ' checked again before calling the service.
                                           If String.IsNullOrEmpty(currentPassword) Then Throw New UserFriendlyException("현재 비밀번호를 입력하세요.")
                                           PasswordHasher.ValidatePasswordConfirmation(newPassword, confirmTextBox.Text, "새 비밀번호")
                                           ' The service receives both the current and the new
                                           ' password; afterwards all three boxes are cleared, so
                                           ' the typed values do not stay in the controls.
                                           Await Task.Run(Sub() _services.Authentication.ChangeMyPassword(currentPassword, newPassword))
                                           currentTextBox.Clear()
                                           newTextBox.Clear()
                                           confirmTextBox.Clear()
                                       End Function
                form.ShowDialog(owner)
            End Using
        End Sub
    End Class
End Namespace
