' Exposes company details and backup options to the rest of the program. Reading company data
' needs any logged-in user, and every write needs an administrator whose id is passed on as the
' actor, while the backup options are read without a session check.
Imports RentalManager.Common
Imports RentalManager.Core.Contracts
Imports RentalManager.Core.Models

Namespace Services

    Public NotInheritable Class SettingsService
        Private ReadOnly _repository As ISettingsRepository
        Private ReadOnly _session As SessionContext

        Public Sub New(repository As ISettingsRepository, session As SessionContext)
            _repository = repository
            _session = session
        End Sub

        Public Function Company() As CompanyInfo
            _session.RequireUser()
            Return _repository.GetCompany()
        End Function

        Public Sub SaveCompany(value As CompanyInfo)
            Dim actor = _session.RequireAdministrator()
            ' Each field is trimmed and length-checked in place, so the repository receives the
            ' cleaned values.
            value.CompanyName = Validation.Required(value.CompanyName, "업체명", 120)
            value.BusinessNumber = Validation.OptionalText(value.BusinessNumber, "사업자번호", 30)
            value.RepresentativeName = Validation.OptionalText(value.RepresentativeName, "대표자", 60)
            value.Phone = Validation.OptionalText(value.Phone, "전화번호", 40)
            value.Email = Validation.OptionalText(value.Email, "이메일", 200)
            ' Runs after trimming, so an address with surrounding spaces passes once it has been
            ' trimmed.
            Validation.Email(value.Email)
            value.Address = Validation.OptionalText(value.Address, "주소", 400)
            _repository.SaveCompany(value, actor)
        End Sub

        Public Function BackupOnExit() As Boolean
            ' Only a stored value of exactly "1" enables the backup, and "1" is also passed as the
            ' default.
            Return _repository.GetSetting("BackupOnExit", "1") = "1"
        End Function

        Public Function BackupRetention() As Integer
            Dim value As Integer
            ' Unparsable or out-of-range text falls back to 30; for example, "0" and "500" both
            ' give 30, which matches the range SaveBackupSettings enforces.
            If Not Integer.TryParse(_repository.GetSetting("BackupRetention", "30"), value) OrElse value < 1 OrElse value > 365 Then Return 30
            Return value
        End Function

        Public Sub SaveBackupSettings(onExit As Boolean, retention As Integer)
            Dim actor = _session.RequireAdministrator()
            If retention < 1 OrElse retention > 365 Then Throw New UserFriendlyException("백업 보존 개수는 1~365로 입력하세요.")
            _repository.SaveBackupSettings(onExit, retention, actor)
        End Sub

        Public Sub RecordMaintenance(action As String, description As String)
            _repository.AddAudit(_session.RequireAdministrator(), action, "SYSTEM", description)
        End Sub
    End Class

End Namespace
