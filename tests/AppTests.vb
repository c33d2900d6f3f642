Imports System.Windows.Forms
Imports RentalManager.App
Imports RentalManager.App.Forms
Imports RentalManager.App.UI
Imports RentalManager.Common
Imports RentalManager.Core.Models
Imports Xunit

Public Class AppTests
    ''' <summary>
    ''' The program's services after first-run setup, with a customer and a stocked product.
    ''' </summary>
    Private Shared Function SignedIn(administrator As Boolean) As AppServices
        Dim store As New Store()
        store.AddCustomer("김고객")
        store.Catalog.AdjustStock(store.AddProduct("의자", "QUANTITY", 3000), 5, "입고")
        If Not administrator Then store.SignInStaff()
        Return store.Services
    End Function

    ''' <summary>
    ''' Shows the main window after telling the driver to expect it. It then waits until the
    ''' dashboard page exists, so later steps work on a built window.
    ''' </summary>
    Private Shared Function OpenMain(services As AppServices, driver As UiDriver) As MainForm
        Dim form As New MainForm(services)
        driver.Expect(form)
        form.Show()
        Assert.True(UiDriver.Until(Function() UiDriver.Member(Of Dictionary(Of String, Control))(form, "_pages").ContainsKey("dashboard")))
        Return form
    End Function

    <Fact>
    Public Sub AdministratorWindowBuildsEveryPage()
        Dim services = SignedIn(True)
        Using driver As New UiDriver()
            Using form = OpenMain(services, driver)
                ' The navigation keys are the entries offered to the signed-in role, and an
                ' administrator must see settings among them.
                Dim keys = UiDriver.Member(Of Dictionary(Of String, NavigationButton))(form, "_navigation").Keys.ToList()
                Assert.Contains("settings", keys)
                ' Visits every page plus help, which has no navigation button. Messages are pumped
                ' after each one so each page finishes loading before the next.
                For Each key In keys.Concat({"help"})
                    UiDriver.Invoke(form, "Navigate", key)
                    UiDriver.Pump(300)
                Next
                ' Sends one character of the customer's name through the search page.
                UiDriver.Member(Of TextBox)(form, "_search").Text = "김"
                UiDriver.Invoke(form, "SearchNow")
                UiDriver.Pump(500)
                Dim pages = UiDriver.Member(Of Dictionary(Of String, Control))(form, "_pages")
                ' Each visited key leaves one built page, and help and search add two more, so the
                ' page count is the key count plus two.
                Assert.Equal(keys.Count + 2, pages.Count)
                ' The search page must mention the customer, either in a label or in a grid cell.
                Assert.Contains("고객", UiDriver.Labels(pages("search")).Concat(Grids(pages("search"))))
                Assert.Empty(driver.Unexpected)
                form.HasQueuedRestore = True
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Gathers the text of every grid cell below a control. A grid yields its cells, and any other
    ''' control is searched through its children.
    ''' </summary>
    Private Shared Function Grids(root As Control) As IEnumerable(Of String)
        Return root.Controls.Cast(Of Control)().SelectMany(Function(child) If(TypeOf child Is DataGridView,
            DirectCast(child, DataGridView).Rows.Cast(Of DataGridViewRow)().SelectMany(Function(row) row.Cells.Cast(Of DataGridViewCell)().Select(Function(cell) Convert.ToString(cell.Value))), Grids(child)))
    End Function

    <Fact>
    Public Sub StaffWindowOffersNoAdministratorPages()
        Dim services = SignedIn(False)
        Using driver As New UiDriver()
            Using form = OpenMain(services, driver)
                ' A staff sign-in still reaches customers but gets no entries for users, audit or
                ' settings.
                Dim keys = UiDriver.Member(Of Dictionary(Of String, NavigationButton))(form, "_navigation").Keys
                Assert.Contains("customers", keys)
                Assert.DoesNotContain("users", keys)
                Assert.DoesNotContain("audit", keys)
                Assert.DoesNotContain("settings", keys)
                Assert.Empty(driver.Unexpected)
                form.HasQueuedRestore = True
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ReservationFormNeedsALineThenSaves()
        Dim services = SignedIn(True)
        Using form As New RentalReservationForm(services, 0), driver As New UiDriver(form)
            form.Show()
            UiDriver.Pump(200)
            ' Saving with no lines must fail: the form stays open and shows the message asking for
            ' a rental line.
            UiDriver.Save(form)
            UiDriver.Pump(200)
            Assert.True(form.Visible)
            Assert.Contains("렌탈 품목을(를) 입력하세요.", UiDriver.Labels(form))

            ' The line dialog takes the only product with its default price and quantity 1.
            driver.OnDialog = Function(dialog)
                                  ' Only the line dialog is saved here, and any other dialog gets
                                  ' False back.
                                  If Not dialog.Text.StartsWith("렌탈 품목") Then Return False
                                  UiDriver.Save(dialog)
                                  Return True
                              End Function
            UiDriver.Invoke(form, "AddLine_Click", form, EventArgs.Empty)
            UiDriver.Save(form)
            ' Once a line exists, saving closes the form with OK, and the wait gives the close
            ' time to finish.
            Assert.True(UiDriver.Until(Function() form.DialogResult = DialogResult.OK))
            Assert.Empty(driver.Unexpected)
        End Using
        ' Reads the saved order back: one line for the stocked product at its catalog price of
        ' 3000, ending one day after today.
        Dim orders = services.Rentals.ReadOrders("reservations", "김고객")
        Dim order = services.Rentals.GetOrder(CLng(orders.Rows(0)("Id")))
        Assert.Equal("의자", order.Lines.Single().ProductName)
        Assert.Equal(3000L, order.Lines.Single().UnitPrice)
        Assert.Equal(Date.Today.AddDays(1), order.EndDate)
    End Sub

    <Fact>
    Public Sub OrderDetailsCloseWithTheirButton()
        ' Builds a two-day reservation directly through the rental service, so the details view
        ' opens on an existing order.
        Dim store As New Store()
        Dim chair = store.AddProduct("의자", "QUANTITY")
        store.Catalog.AdjustStock(chair, 5, "입고")
        Dim id = store.Rentals.CreateReservation(New RentalOrder With {.CustomerId = store.AddCustomer("김고객"), .StartDate = Date.Today, .EndDate = Date.Today.AddDays(2),
            .BillingMode = "ONCE", .Lines = {New RentalLine With {.ProductId = chair, .Quantity = 1}}.ToList()})
        Dim errorText As String = Nothing
        Using driver As New UiDriver()
            ' Every dialog raised is saved at once and its error label captured. The handler
            ' returns True only when the save ended the dialog with OK.
            driver.OnDialog = Function(dialog)
                                  UiDriver.Save(dialog)
                                  errorText = UiDriver.Member(Of Label)(dialog, "_errorLabel").Text
                                  Return dialog.DialogResult = DialogResult.OK
                              End Function
            ' Opens the details view with no owner window.
            Call New RentalEditors(store.Services).Details(Nothing, store.Rentals.GetOrder(id))
            Assert.Empty(driver.Unexpected)
        End Using
        ' An empty error label means closing through the save button raised no validation message.
        Assert.Equal("", errorText)
    End Sub
End Class
