Imports System.Globalization

Namespace Global.RentalManager.Common
''' <summary>
''' Times are stored as UTC text "yyyy-MM-dd HH:mm:ss", the same form SQLite's CURRENT_TIMESTAMP
''' gives the schema's defaults.
''' </summary>
Public NotInheritable Class DbTime
    Private Const Format As String = "yyyy-MM-dd HH:mm:ss"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Nothing means now.
    ''' </summary>
    Public Shared Function UtcText(Optional value As Date? = Nothing) As String
        Return If(value, Date.UtcNow).ToUniversalTime().ToString(Format, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ParseUtc(text As String) As Date
        Return Date.ParseExact(text, Format, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal)
    End Function

    ''' <summary>
    ''' Throws FormatException for text that is not in the stored form.
    ''' </summary>
    Public Shared Function ToLocalDisplay(text As String) As String
        Return ParseUtc(text).ToLocalTime().ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture)
    End Function
End Class
End Namespace
