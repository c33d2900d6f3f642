' Plain data records for catalog products, rental policies and dashboard counts, which the catalog
' service validates and passes to its repository. Their defaults give a new record a usable
' starting state: RowVersion 1, active, serial inventory and a day rental unit. As a result, an
' untouched instance already passes the service's choice checks for those fields.
Imports RentalManager.Common

Namespace Models

Public Class Product
    Public Property Id As Long
    Public Property RowVersion As Long = 1
    Public Property ProductCode As String = ""
    Public Property ProductName As String = ""
    ''' <summary>
    ''' Defaults to 1 rather than 0, so an unedited product passes the service's positive-id check
    ''' for category and policy.
    ''' </summary>
    Public Property CategoryId As Long = 1
    Public Property RentalPolicyId As Long = 1
    Public Property InventoryMode As String = "SERIAL"
    Public Property Manufacturer As String = ""
    Public Property ModelName As String = ""
    Public Property DefaultRentalUnit As String = "DAY"
    Public Property DefaultRentalPrice As Long
    Public Property DefaultDeposit As Long
    Public Property Description As String = ""
    Public Property IsActive As Boolean = True
    Public Property IsDeleted As Boolean
End Class

Public Class RentalPolicy
    Public Property Id As Long
    Public Property RowVersion As Long = 1
    Public Property PolicyName As String = ""
    Public Property RentalUnit As String = "DAY"
    Public Property MinimumDuration As Integer = 1
    Public Property DefaultDepositAmount As Long
    Public Property LateFeeAmount As Long
    Public Property Terms As String = ""
    Public Property IsActive As Boolean = True
End Class

Partial Public Class DashboardSummary
    Public Property ReservationCount As Integer
    Public Property RentalCount As Integer
    Public Property OverdueCount As Integer
    Public Property UnbilledCount As Integer
    Public Property UnpaidCount As Integer
End Class

End Namespace
