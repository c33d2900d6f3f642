' Plain data classes for rental orders and their lines, assets, categories, company details,
' customers, dashboard counts and id-name lookup pairs, with no behaviour of their own. Most carry
' an Id and a RowVersion that starts at 1. String properties default to empty strings rather than
' Nothing. Status-like fields hold uppercase code strings, with defaults such as ONCE, RESERVED,
' AVAILABLE and PERSON.
Imports System.Collections.Generic

Namespace Models
Public Class RentalOrder
    Public Property Id As Long
    Public Property RowVersion As Long = 1
    Public Property OrderCode As String = ""
    Public Property ContractCode As String = ""
    Public Property CustomerId As Long
    Public Property CustomerName As String = ""
    ''' <summary>
    ''' Both dates are computed when each instance is created, so a new order covers today through
    ''' tomorrow, one day apart.
    ''' </summary>
    Public Property StartDate As Date = Date.Today
    Public Property EndDate As Date = Date.Today.AddDays(1)
    Public Property BillingMode As String = "ONCE"
    Public Property Status As String = "RESERVED"
    Public Property Memo As String = ""
    ''' <summary>
    ''' Dispatch and return dates stay Nothing until they are set, which separates "not yet
    ''' happened" from a real date.
    ''' </summary>
    Public Property DispatchedDate As Date?
    Public Property ReturnedDate As Date?
    ''' <summary>
    ''' Each order is created with its own empty line list, so orders never share lines by default.
    ''' </summary>
    Public Property Lines As New List(Of RentalLine)
End Class

Public Class RentalLine
    Public Property ProductId As Long
    Public Property ProductName As String = ""
    Public Property AssetId As Long
    Public Property AssetCode As String = ""
    Public Property Quantity As Integer = 1
    Public Property UnitPrice As Long
End Class

Public Class Asset
    Public Property Id As Long
    Public Property RowVersion As Long = 1
    Public Property AssetCode As String = ""
    Public Property ProductId As Long
    Public Property BranchId As Long = 1
    Public Property SerialNumber As String = ""
    Public Property AssetStatus As String = "AVAILABLE"
    Public Property StorageLocation As String = ""
    ''' <summary>
    ''' PurchaseDate is stored as text rather than Date, so an unset purchase date is an empty
    ''' string.
    ''' </summary>
    Public Property PurchaseDate As String = ""
    Public Property PurchasePrice As Long
    Public Property Memo As String = ""
End Class

Public Class Category
    Public Property Id As Long
    Public Property RowVersion As Long = 1
    Public Property CategoryName As String = ""
    Public Property IsActive As Boolean = True
End Class

Public Class CompanyInfo
    ''' <summary>
    ''' Company info starts with Id 1, unlike the other models whose Id starts at 0.
    ''' </summary>
    Public Property Id As Long = 1
    Public Property RowVersion As Long = 1
    Public Property CompanyName As String = ""
    Public Property BusinessNumber As String = ""
    Public Property RepresentativeName As String = ""
    Public Property Phone As String = ""
    Public Property Email As String = ""
    Public Property Address As String = ""
End Class

Public Class Customer
    Public Property Id As Long
    Public Property RowVersion As Long = 1
    Public Property CustomerCode As String = ""
    Public Property CustomerType As String = "PERSON"
    Public Property CustomerName As String = ""
    Public Property Mobile As String = ""
    Public Property Phone As String = ""
    Public Property Email As String = ""
    Public Property BusinessNumber As String = ""
    Public Property RepresentativeName As String = ""
    Public Property Address As String = ""
    Public Property Memo As String = ""
    ''' <summary>
    ''' IsDeleted is a flag on the record and defaults to False.
    ''' </summary>
    Public Property IsDeleted As Boolean
End Class

Partial Public Class DashboardSummary
    Public Property Customers As Long
    Public Property Products As Long
    Public Property Assets As Long
    Public Property AvailableAssets As Long
    Public Property ServiceAssets As Long
    Public Property QuantityStock As Long
End Class

Public Class LookupItem
    Public Property Id As Long
    Public Property Name As String = ""
End Class
End Namespace
