' Reads and writes the single company record (always Id 1), key/value system settings and audit
' entries in the application database. Reads open a short-lived connection. Writes run inside
' DatabaseManager.InTransaction, so each change is committed together with the audit entry that
' records it. The company record only exists after first-time setup has inserted it, and
' GetCompany refuses to continue until then.
Imports RentalManager.Core.Contracts
Imports RentalManager.Core.Models
Imports RentalManager.Common
Imports RentalManager.Data.Database
Namespace Repositories
Public NotInheritable Class SettingsRepository
    Implements ISettingsRepository
    ''' <summary>
    ''' Shared by every method; each call opens its own connection or transaction through it, and no
    ''' connection is held between calls.
    ''' </summary>
    Private ReadOnly _database As DatabaseManager

    Public Sub New(ByVal database As DatabaseManager)
        _database = database
    End Sub

    Public Function GetCompany() As CompanyInfo Implements ISettingsRepository.GetCompany
        Using connection = _database.OpenConnection()
            ' The company is looked up only by the fixed Id 1 that first-time administrator setup
            ' inserts, so a missing row means setup has not been done yet and a user-facing error
            ' is raised.
            Dim table = Sql.Table(connection, Nothing, "SELECT * FROM Companies WHERE Id=1")
            If table.Rows.Count = 0 Then Throw New UserFriendlyException("최초 업체 설정이 필요합니다.")
            Dim row = table.Rows(0)
            Return New CompanyInfo With {.Id = 1, .RowVersion = Sql.Number(row, "RowVersion"), .CompanyName = Sql.Text(row, "CompanyName"), .BusinessNumber = Sql.Text(row, "BusinessNumber"), .RepresentativeName = Sql.Text(row, "RepresentativeName"), .Phone = Sql.Text(row, "Phone"), .Email = Sql.Text(row, "Email"), .Address = Sql.Text(row, "Address")}
        End Using
    End Function

    Public Sub SaveCompany(ByVal value As CompanyInfo, ByVal actorId As Long) Implements ISettingsRepository.SaveCompany
        _database.InTransaction(Function(connection, transaction)
                                    ' Optimistic concurrency: the update matches only when the
                                    ' caller's RowVersion is still current, and it bumps the
                                    ' version. A stale version affects zero rows, and that count
                                    ' is handed to Sql.ExpectSingle.
                                    Sql.ExpectSingle(Sql.Execute(connection, transaction, "UPDATE Companies SET CompanyName=@n,BusinessNumber=@b,RepresentativeName=@r,Phone=@p,Email=@e,Address=@a,UpdatedAt=@t,RowVersion=RowVersion+1 WHERE Id=1 AND RowVersion=@v", "@n", value.CompanyName, "@b", value.BusinessNumber, "@r", value.RepresentativeName, "@p", value.Phone, "@e", value.Email, "@a", value.Address, "@t", DbTime.UtcText(Nothing), "@v", value.RowVersion))
                                    Sql.Audit(connection, transaction, actorId, "UPDATE", "COMPANY", 1, "업체 정보 수정")
                                    Return True
                                End Function)
    End Sub

    Public Function GetSetting(ByVal key As String, ByVal defaultValue As String) As String Implements ISettingsRepository.GetSetting
        Using connection = _database.OpenConnection()
            Dim value As Object = Sql.Scalar(connection, Nothing, "SELECT SettingValue FROM SystemSettings WHERE SettingKey=@k", "@k", key)
            ' A null result or a stored NULL both fall back to the caller's default. Values come
            ' back as raw text, so callers parse them themselves.
            If value Is Nothing OrElse value Is DBNull.Value Then Return defaultValue
            Return CStr(value)
        End Using
    End Function

    Public Sub SaveBackupSettings(ByVal onExit As Boolean, ByVal retention As Integer, ByVal actorId As Long) Implements ISettingsRepository.SaveBackupSettings
        _database.InTransaction(Function(connection, transaction)
                                    ' SQLite upsert: the first save inserts the key, and later
                                    ' saves overwrite the value and timestamp in place. The flag
                                    ' is stored as "1" or "0".
                                    Sql.Execute(connection, transaction, "INSERT INTO SystemSettings(SettingKey,SettingValue,UpdatedAt) VALUES('BackupOnExit',@v,@t) ON CONFLICT(SettingKey) DO UPDATE SET SettingValue=excluded.SettingValue,UpdatedAt=excluded.UpdatedAt", "@v", If(onExit, "1", "0"), "@t", DbTime.UtcText(Nothing))
                                    ' Invariant culture keeps the number free of locale-specific
                                    ' digit grouping. Example: 30 is stored as "30".
                                    Sql.Execute(connection, transaction, "INSERT INTO SystemSettings(SettingKey,SettingValue,UpdatedAt) VALUES('BackupRetention',@v,@t) ON CONFLICT(SettingKey) DO UPDATE SET SettingValue=excluded.SettingValue,UpdatedAt=excluded.UpdatedAt", "@v", retention.ToString(Globalization.CultureInfo.InvariantCulture), "@t", DbTime.UtcText(Nothing))
                                    Sql.Audit(connection, transaction, actorId, "SETTINGS", "SYSTEM", 0, "자동 백업 설정 변경")
                                    Return True
                                End Function)
    End Sub

    Public Sub AddAudit(ByVal actorId As Long, ByVal action As String, ByVal entity As String, ByVal description As String) Implements ISettingsRepository.AddAudit
        _database.InTransaction(Function(connection, transaction)
                                    ' A single audit row is still wrapped in a transaction so it
                                    ' uses the same write path as the other methods. The entity id
                                    ' is always 0 here.
                                    Sql.Audit(connection, transaction, actorId, action, entity, 0, description)
                                    Return True
                                End Function)
    End Sub
End Class
End Namespace
