' Stores user accounts and their login state: counting and looking up users, first-time setup,
' recording login outcomes, password changes, a display listing, and creating or editing users.
' Credential reads map a Users row, including its password digest fields, into a UserCredential.
' Every update is guarded by the row's RowVersion and increments it, so callers must pass back the
' version they last read. Each write runs in one DatabaseManager transaction together with its
' audit entry.
Imports RentalManager.Core.Contracts
Imports RentalManager.Core.Models
Imports RentalManager.Common
Imports RentalManager.Data.Database
Namespace Repositories
Public NotInheritable Class UserRepository
    Implements IUserRepository
    Private ReadOnly _database As DatabaseManager

    Public Sub New(ByVal database As DatabaseManager)
        _database = database
    End Sub

    Public Function CountUsers() As Long Implements IUserRepository.CountUsers
        Using connection = _database.OpenConnection()
            ' Zero means no account exists yet, the same condition CreateFirstAdministrator
            ' rechecks inside its own transaction.
            Return Convert.ToInt64(Sql.Scalar(connection, Nothing, "SELECT COUNT(*) FROM Users"))
        End Using
    End Function

    Private Shared Function MapCredential(ByVal tableValue As DataTable) As UserCredential
        ' Returns Nothing when the query found no user, and otherwise maps only the first row.
        If tableValue.Rows.Count = 0 Then Return Nothing
        Dim row = tableValue.Rows(0)
        Return New UserCredential With {.Id = Sql.Number(row, "Id"), .RowVersion = Sql.Number(row, "RowVersion"), .LoginId = Sql.Text(row, "LoginId"), .UserName = Sql.Text(row, "UserName"), .RoleCode = Sql.Text(row, "RoleCode"), .IsActive = Sql.Flag(row, "IsActive"), .FailedLoginCount = CInt(Sql.Number(row, "FailedLoginCount")), .LockedUntilUtc = Sql.Text(row, "LockedUntilUtc"), .Digest = New PasswordDigest With {.Hash = Sql.Text(row, "PasswordHash"), .Salt = Sql.Text(row, "PasswordSalt"), .Iterations = CInt(Sql.Number(row, "PasswordIterations")), .Algorithm = Sql.Text(row, "PasswordAlgorithm")}}
    End Function

    Public Function FindCredential(ByVal loginId As String) As UserCredential Implements IUserRepository.FindCredential
        Using connection = _database.OpenConnection()
            ' Yields Nothing for an unknown login id, so callers must handle a missing account.
            Return MapCredential(Sql.Table(connection, Nothing, "SELECT * FROM Users WHERE LoginId=@login", "@login", loginId))
        End Using
    End Function

    Public Function GetCredential(ByVal id As Long) As UserCredential Implements IUserRepository.GetCredential
        Using connection = _database.OpenConnection()
            Return MapCredential(Sql.Table(connection, Nothing, "SELECT * FROM Users WHERE Id=@id", "@id", id))
        End Using
    End Function

    Public Function CreateFirstAdministrator(ByVal companyName As String, ByVal loginId As String, ByVal userName As String, ByVal digest As PasswordDigest) As Long Implements IUserRepository.CreateFirstAdministrator
        Return _database.InTransaction(Function(connection, transaction)
                                           ' The count is repeated inside the transaction, so
                                           ' setup refuses to run once any user exists.
                                           If Convert.ToInt64(Sql.Scalar(connection, transaction, "SELECT COUNT(*) FROM Users")) <> 0 Then Throw New UserFriendlyException("최초 관리자 설정이 이미 완료되었습니다.")
                                           ' Creates the company with the fixed Id 1 that
                                           ' GetCompany and SaveCompany use, followed by the main
                                           ' branch with Id 1 that every user insert references as
                                           ' BranchId.
                                           Sql.Execute(connection, transaction, "INSERT INTO Companies(Id,CompanyName) VALUES(1,@n)", "@n", companyName)
                                           Sql.Execute(connection, transaction, "INSERT INTO Branches(Id,CompanyId,BranchCode,BranchName) VALUES(1,1,'MAIN','본점')")
                                           Sql.Execute(connection, transaction, "INSERT INTO Users(BranchId,LoginId,UserName,PasswordHash,PasswordSalt,PasswordIterations,RoleCode) VALUES(1,@l,@n,@h,@s,@i,'ADMIN')", "@l", loginId, "@n", userName, "@h", digest.Hash, "@s", digest.Salt, "@i", digest.Iterations)
                                           ' last_insert_rowid on this connection gives the new
                                           ' administrator's id, which also serves as the actor of
                                           ' the setup audit entry.
                                           Dim id = Convert.ToInt64(Sql.Scalar(connection, transaction, "SELECT last_insert_rowid()"))
                                           Sql.Audit(connection, transaction, id, "SETUP", "SYSTEM", 0, "최초 관리자와 업체 생성")
                                           Return id
                                       End Function)
    End Function

    Public Function RecordLoginResult(ByVal id As Long, ByVal rowVersion As Long, ByVal success As Boolean) As Boolean Implements IUserRepository.RecordLoginResult
        Return _database.InTransaction(Function(connection, transaction)
                                           ' The row is found only if the caller's RowVersion is
                                           ' current and the account is active. Otherwise the
                                           ' method returns False without writing anything.
                                           Dim table = Sql.Table(connection, transaction, "SELECT * FROM Users WHERE Id=@id AND RowVersion=@v AND IsActive=1", "@id", id, "@v", rowVersion)
                                           If table.Rows.Count = 0 Then Return False
                                           Dim row = table.Rows(0)
                                           Dim lockText = Sql.Text(row, "LockedUntilUtc")
                                           ' While a lock is still in the future the attempt is
                                           ' rejected and not counted, so repeated tries during a
                                           ' lock do not extend it.
                                           If lockText <> "" AndAlso DbTime.ParseUtc(lockText) > DateTime.UtcNow Then Return False
                                           If success Then
                                               ' On success the failure counter and any expired
                                               ' lock are cleared, and the last-login time is set.
                                               Sql.ExpectSingle(Sql.Execute(connection, transaction, "UPDATE Users SET FailedLoginCount=0,LockedUntilUtc=NULL,LastLoginAt=@t,RowVersion=RowVersion+1 WHERE Id=@id AND RowVersion=@v", "@t", DbTime.UtcText(Nothing), "@id", id, "@v", rowVersion))
                                               Sql.Audit(connection, transaction, id, "LOGIN", "USER", id, "로그인 성공")
                                           Else
                                               ' A leftover lock text can only be an expired one at
                                               ' this point, so counting restarts at 1. Otherwise
                                               ' the stored count goes up by one. Example: 4
                                               ' earlier failures and no lock gives 5.
                                               Dim failed = If(lockText <> "", 1, CInt(Sql.Number(row, "FailedLoginCount")) + 1)
                                               ' Reaching 5 failures locks the account for five
                                               ' minutes from now. Below that the lock column is
                                               ' written as NULL.
                                               Dim lockValue As Object = If(failed >= 5, DbTime.UtcText(DateTime.UtcNow.AddMinutes(5)), DBNull.Value)
                                               Sql.ExpectSingle(Sql.Execute(connection, transaction, "UPDATE Users SET FailedLoginCount=@c,LockedUntilUtc=@u,RowVersion=RowVersion+1 WHERE Id=@id AND RowVersion=@v", "@c", failed, "@u", lockValue, "@id", id, "@v", rowVersion))
                                               Sql.Audit(connection, transaction, id, "LOGIN_FAILED", "USER", id, "로그인 실패")
                                           End If
                                           Return True
                                       End Function)
    End Function

    Public Sub ChangePassword(ByVal id As Long, ByVal rowVersion As Long, ByVal digest As PasswordDigest, ByVal actorId As Long) Implements IUserRepository.ChangePassword
        _database.InTransaction(Function(connection, transaction)
                                    ' Also clears the failure count and lock, so a password reset
                                    ' unlocks the account. Inactive accounts or stale versions
                                    ' match no row.
                                    Sql.ExpectSingle(Sql.Execute(connection, transaction, "UPDATE Users SET PasswordHash=@h,PasswordSalt=@s,PasswordIterations=@i,PasswordAlgorithm=@a,FailedLoginCount=0,LockedUntilUtc=NULL,RowVersion=RowVersion+1,UpdatedAt=@t WHERE Id=@id AND RowVersion=@v AND IsActive=1", "@h", digest.Hash, "@s", digest.Salt, "@i", digest.Iterations, "@a", digest.Algorithm, "@t", DbTime.UtcText(Nothing), "@id", id, "@v", rowVersion))
                                    Sql.Audit(connection, transaction, actorId, "PASSWORD_CHANGE", "USER", id, "비밀번호 변경")
                                    Return True
                                End Function)
    End Sub

    Public Function ReadUsers() As DataTable Implements IUserRepository.ReadUsers
        Using connection = _database.OpenConnection()
            ' Returns display-ready columns with Korean headers. Any role code other than ADMIN is
            ' shown with the staff label, and any IsActive value other than 1 is shown as stopped.
            Return Sql.Table(connection, Nothing, "SELECT Id,RowVersion,LoginId AS 아이디,UserName AS 이름,CASE RoleCode WHEN 'ADMIN' THEN '관리자' ELSE '직원' END AS 권한,CASE IsActive WHEN 1 THEN '사용' ELSE '중지' END AS 상태,LastLoginAt AS 최근로그인일시 FROM Users ORDER BY Id")
        End Using
    End Function

    Public Function SaveUser(ByVal value As UserEdit, ByVal digest As PasswordDigest, ByVal actorId As Long) As Long Implements IUserRepository.SaveUser
        Return _database.InTransaction(Function(connection, transaction)
                                           Dim id = value.Id
                                           ' Id 0 marks a new user, which must come with a
                                           ' password digest.
                                           If id = 0 Then
                                               If digest Is Nothing Then Throw New UserFriendlyException("신규 사용자의 비밀번호를 입력하세요.")
                                               Sql.Execute(connection, transaction, "INSERT INTO Users(BranchId,LoginId,UserName,RoleCode,IsActive,PasswordHash,PasswordSalt,PasswordIterations) VALUES(1,@l,@n,@r,@active,@h,@s,@i)", "@l", value.LoginId, "@n", value.UserName, "@r", value.RoleCode, "@active", If(value.IsActive, 1, 0), "@h", digest.Hash, "@s", digest.Salt, "@i", digest.Iterations)
                                               id = Convert.ToInt64(Sql.Scalar(connection, transaction, "SELECT last_insert_rowid()"))
                                           Else
                                               ' 자기 자신을 비활성하거나 관리자 권한을 제거하면 잠금이 발생할 수 있습니다.
                                               If id = actorId AndAlso (Not value.IsActive OrElse value.RoleCode <> "ADMIN") Then Throw New UserFriendlyException("자기 관리자 계정은 비활성화하거나 권한을 낮출 수 없습니다.")
                                               ' Deactivating or demoting must leave at least one
                                               ' other active administrator. Example: with two
                                               ' active admins, demoting one counts 1 other and is
                                               ' allowed; with a single admin, the count is 0 and
                                               ' the change is rejected.
                                               If Not value.IsActive OrElse value.RoleCode <> "ADMIN" Then
                                                   Dim otherAdministrators = Convert.ToInt64(Sql.Scalar(connection, transaction, "SELECT COUNT(*) FROM Users WHERE Id<>@id AND IsActive=1 AND RoleCode='ADMIN'", "@id", id))
                                                   If otherAdministrators = 0 Then Throw New UserFriendlyException("활성 관리자를 최소 1명 유지해야 합니다.")
                                               End If
                                               ' Version-checked update of the profile fields. A
                                               ' stale RowVersion changes no row, and that count
                                               ' goes to Sql.ExpectSingle.
                                               Sql.ExpectSingle(Sql.Execute(connection, transaction, "UPDATE Users SET LoginId=@l,UserName=@n,RoleCode=@r,IsActive=@active,RowVersion=RowVersion+1,UpdatedAt=@t WHERE Id=@id AND RowVersion=@v", "@l", value.LoginId, "@n", value.UserName, "@r", value.RoleCode, "@active", If(value.IsActive, 1, 0), "@t", DbTime.UtcText(Nothing), "@id", id, "@v", value.RowVersion))
                                               ' This password update has no version condition. It
                                               ' relies on the preceding versioned update in the
                                               ' same transaction having succeeded, and it also
                                               ' clears the lockout.
                                               If digest IsNot Nothing Then Sql.Execute(connection, transaction, "UPDATE Users SET PasswordHash=@h,PasswordSalt=@s,PasswordIterations=@i,PasswordAlgorithm=@a,FailedLoginCount=0,LockedUntilUtc=NULL WHERE Id=@id", "@h", digest.Hash, "@s", digest.Salt, "@i", digest.Iterations, "@a", digest.Algorithm, "@id", id)
                                           End If
                                           ' value.Id is used rather than id because id has been
                                           ' replaced by the new row id on insert. This keeps
                                           ' CREATE and UPDATE apart in the audit entry.
                                           Sql.Audit(connection, transaction, actorId, If(value.Id = 0, "CREATE", "UPDATE"), "USER", id, "사용자 정보 저장" & If(digest Is Nothing, "", " / 비밀번호 설정"))
                                           Return id
                                       End Function)
    End Function
End Class
End Namespace
