' Edits the line items of a rental order inside the reservation form. The order's Lines list is
' the source of truth. RefreshLines rebuilds the grid from it after each change, keeping a hidden
' LineIndex column so that grid rows map back to list positions. EditLine opens a nested dialog
' for a new line (index -1) or an existing one, validates the input and writes the result back
' into the list. The click handlers route to EditLine or remove a line by its index.
Imports System.Data
Imports RentalManager.App.UI
Imports RentalManager.Common
Imports RentalManager.Core
Imports RentalManager.Core.Models

Namespace Forms
    Partial Public NotInheritable Class RentalReservationForm
        Inherits EditFormBase

        Private ReadOnly _services As AppServices
        Private ReadOnly _value As RentalOrder
        Private ReadOnly _lines As DataGridView
        Private ReadOnly _itemsPanel As TableLayoutPanel

        ''' <summary>
        ''' Reads the hidden LineIndex from the bound DataRowView rather than using the row
        ''' position, so it still finds the right list item if the grid is sorted. Callers check
        ''' CurrentRow first.
        ''' </summary>
        Private Function SelectedLineIndex() As Integer
            Return CInt(CType(_lines.CurrentRow.DataBoundItem, DataRowView)("LineIndex"))
        End Function

        Private Sub RefreshLines()
            ' A fresh table is built on every refresh. The amount column is Quantity times
            ' UnitPrice, for example 3 × 15000 = 45000.
            Dim table As New DataTable()
            table.Columns.Add("LineIndex", GetType(Integer))
            table.Columns.Add("상품")
            table.Columns.Add("자산번호")
            table.Columns.Add("수량", GetType(Integer))
            table.Columns.Add("단가", GetType(Long))
            table.Columns.Add("금액", GetType(Long))
            For i = 0 To _value.Lines.Count - 1
                Dim l = _value.Lines(i)
                table.Rows.Add(i, l.ProductName, l.AssetCode, l.Quantity, l.UnitPrice, l.Quantity * l.UnitPrice)
            Next
            ' The old table is disposed only after the grid is bound to the new one, so the grid
            ' never points at a disposed source.
            Dim old = TryCast(_lines.DataSource, DataTable)
            _lines.DataSource = table
            _lines.Columns("LineIndex").Visible = False
            If old IsNot Nothing Then old.Dispose()
            ' Writes one ProductId:AssetId:Quantity:UnitPrice entry per line, joined by "|", for
            ' example "5:3:2:10000|7:12:1:30000".
            _itemsPanel.Text = String.Join("|", _value.Lines.Select(Function(l) l.ProductId.ToString() & ":" & l.AssetId.ToString() & ":" & l.Quantity.ToString() & ":" & l.UnitPrice.ToString()))
        End Sub

        Private Sub EditLine(ByVal index As Integer)
            Try
                ' For an edit, the existing line only supplies initial values. Saving builds a new
                ' RentalLine and replaces that slot in the list.
                Dim line As RentalLine = If(index < 0, New RentalLine(), _value.Lines(index))
                Using dialog As EditFormBase = New EditFormBase("렌탈 품목", "상품 기본 단가를 제안합니다. 계약에 맞는 금액을 확인하고 저장하세요.", "저장")
                    Dim products = dialog.AddLookup("상품 *", _services.Catalog.Lookups(CatalogList.Products, ""), line.ProductId)
                    ' Starts empty; refresh fills it once a product is known.
                    Dim assets = dialog.AddLookup("개별 자산", New List(Of LookupItem)(), line.AssetId)
                    Dim qty = dialog.AddNumber("수량 *", CDec(line.Quantity), 1D, 1000000D)
                    Dim price = dialog.AddMoney("단가 (원) *", line.UnitPrice)
                    dialog.SetHint(price, "단기 계약: 전체 기간 대여료 / 장기 계약: 월 대여료. 보증금은 포함하지 않습니다.")
                    Dim selected As Product = Nothing
                    ' Runs on each product change and once up front. It caches the chosen Product
                    ' in selected, which SaveAction reads.
                    Dim refresh As Action =
                        Sub()
                            If products.SelectedItem Is Nothing Then Return
                            selected = _services.Catalog.GetProduct(LookupId(products))
                            ' Serial products rent one specific asset, so quantity is forced to 1
                            ' and locked. Other products leave the asset list disabled and empty.
                            Dim isSerial = selected.InventoryMode = "SERIAL"
                            assets.Items.Clear()
                            assets.Enabled = isSerial
                            qty.Enabled = Not isSerial
                            If isSerial Then
                                qty.Value = 1D
                                For Each asset In _services.Rentals.AssetChoices(selected.Id)
                                    assets.Items.Add(New OptionItem(asset.Id.ToString(), asset.Name))
                                    If asset.Id = line.AssetId Then assets.SelectedIndex = assets.Items.Count - 1
                                Next
                                ' If no asset matched the line and exactly one exists, it is
                                ' chosen automatically.
                                If assets.SelectedIndex < 0 AndAlso assets.Items.Count = 1 Then assets.SelectedIndex = 0
                            End If
                            ' Keeps the line's saved price while its own product is selected.
                            ' Choosing another product switches to that product's default price,
                            ' and switching back restores the saved one.
                            price.Value = CDec(If(selected.Id = line.ProductId, line.UnitPrice, selected.DefaultRentalPrice))
                        End Sub
                    AddHandler products.SelectedIndexChanged, Sub() refresh()
                    refresh()
                    dialog.SaveAction = Sub()
                                            If selected Is Nothing Then Throw New UserFriendlyException("상품을 선택하세요.")
                                            Dim item As New RentalLine() With {
                                                .ProductId = selected.Id,
                                                .ProductName = selected.ProductName,
                                                .Quantity = Convert.ToInt32(qty.Value),
                                                .UnitPrice = Convert.ToInt64(price.Value)
                                            }
                                            ' Asset fields are set only for serial products; other
                                            ' products keep RentalLine's defaults.
                                            If selected.InventoryMode = "SERIAL" Then
                                                item.AssetId = LookupId(assets)
                                                item.AssetCode = CType(assets.SelectedItem, OptionItem).Caption
                                            End If
                                            ' Skips the line being edited by position, so
                                            ' re-saving it unchanged passes. A new line uses index
                                            ' -1, which matches no position, so it is compared
                                            ' against every existing line.
                                            If _value.Lines.Where(Function(l, i) i <> index).Any(Function(l) l.ProductId = item.ProductId AndAlso l.AssetId = item.AssetId) Then
                                                Throw New UserFriendlyException("이미 추가한 상품/자산입니다. 기존 품목의 수량을 수정하세요.")
                                            End If
                                            If index < 0 Then _value.Lines.Add(item) Else _value.Lines(index) = item
                                        End Sub
                    ' The grid is rebuilt only when the dialog closes with OK.
                    If dialog.ShowDialog(Me) = DialogResult.OK Then RefreshLines()
                End Using
            Catch ex As Exception
                UiErrors.Show(Me, ex)
            End Try
        End Sub

        Private Sub AddLine_Click(ByVal sender As Object, ByVal e As EventArgs)
            EditLine(-1)
        End Sub

        Private Sub EditLine_Click(ByVal sender As Object, ByVal e As EventArgs)
            If _lines.CurrentRow IsNot Nothing Then
                EditLine(SelectedLineIndex())
            End If
        End Sub

        Private Sub RemoveLine_Click(ByVal sender As Object, ByVal e As EventArgs)
            If _lines.CurrentRow IsNot Nothing Then
                ' RefreshLines renumbers the remaining lines, so LineIndex values stay contiguous
                ' after a removal.
                _value.Lines.RemoveAt(SelectedLineIndex())
                RefreshLines()
            End If
        End Sub

    End Class
End Namespace
