Imports System.Data
Imports System.Data.SQLite
Imports System.Text
Imports RentalManager.Common

Namespace Database
Public NotInheritable Class DatabaseManager
    Public Const CurrentSchemaVersion As Integer = 2
    ReadOnly _paths As AppPaths
    ''' <summary>
    ''' Serialises InTransaction and CreateSnapshot within this instance; it does not guard writes
    ''' made through connections opened elsewhere.
    ''' </summary>
    ReadOnly _writeGate As New Object()

    Public Sub New(paths As AppPaths)
        _paths = paths
    End Sub

    Public ReadOnly Property Paths As AppPaths
        Get
            Return _paths
        End Get
    End Property

    Public Function OpenConnection() As SQLiteConnection
        Return OpenFile(_paths.DatabaseFile, False, False)
    End Function

    Public Shared Function OpenFile(fileName As String, allowCreate As Boolean, readOnlyConnection As Boolean) As SQLiteConnection
        Dim builder As New SQLiteConnectionStringBuilder()
        builder.DataSource = fileName
        builder.Version = 3
        builder.Pooling = False
        builder.DefaultTimeout = 5
        builder.FailIfMissing = Not allowCreate
        builder("Read Only") = readOnlyConnection
        Dim connection As New SQLiteConnection(builder.ConnectionString)

        Try
            connection.Open()
            Sql.Execute(connection, Nothing, "PRAGMA foreign_keys=ON; PRAGMA busy_timeout=5000;")
            If Not readOnlyConnection Then Sql.Execute(connection, Nothing, "PRAGMA synchronous=FULL;")
            Return connection
        Catch
            connection.Dispose()
            Throw
        End Try
    End Function

    Public Function InTransaction(Of T)(work As Func(Of SQLiteConnection, SQLiteTransaction, T)) As T
        SyncLock _writeGate
            Using connection = OpenConnection()
                Using transaction = connection.BeginTransaction(IsolationLevel.Serializable)
                    Try
                        ' Commit runs only after work returns normally; any exception leaves the
                        ' transaction uncommitted, and disposing it rolls back.
                        Dim result = work(connection, transaction)
                        transaction.Commit()
                        Return result
                    Catch ex As SQLiteException
                        ' Only SQLiteException is translated; other exceptions from work pass
                        ' through unchanged.
                        Throw TranslateSqlError(ex)
                    End Try
                End Using
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' The message text is tested in a fixed order (unique, then locked or busy, then foreign key),
    ''' so a message matching several patterns gets the first one's text, and an unmatched one gets
    ''' the generic message. The original exception is kept as the inner exception.
    ''' </summary>
    Public Shared Function TranslateSqlError(errorValue As SQLiteException) As UserFriendlyException
        Dim message = errorValue.Message
        Dim display = "데이터를 저장하지 못했습니다. 입력값과 데이터 상태를 확인하세요."
        If message.IndexOf("UNIQUE constraint", StringComparison.OrdinalIgnoreCase) >= 0 Then
            display = "같은 코드, 이름, 아이디 또는 시리얼번호가 이미 존재합니다."
        ElseIf message.IndexOf("locked", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               message.IndexOf("busy", StringComparison.OrdinalIgnoreCase) >= 0 Then
            display = "데이터베이스가 사용 중입니다. 외부 DB 편집 도구를 닫고 다시 시도하세요."
        ElseIf message.IndexOf("FOREIGN KEY", StringComparison.OrdinalIgnoreCase) >= 0 Then
            display = "연결된 정보가 존재하지 않거나 다른 데이터에서 사용 중입니다. 목록을 새로고침하세요."
        End If

        Return New UserFriendlyException(display, errorValue)
    End Function

    Public Shared Function InitialMigrationText() As String
        Return MigrationText(1)
    End Function

    Private Shared Function MigrationText(version As Integer) As String
        ' Only version 1 selects the first script; any other number, including 3 or 0, selects the
        ' second.
        Dim resource = If(version = 1, "001_Initial.sql", "002_RentalWorkflow.sql")
        Dim name = "RentalManager.Data.Migrations." & resource

        Using stream = GetType(DatabaseManager).Assembly.GetManifestResourceStream(name)
            If stream Is Nothing Then Throw New InvalidOperationException("DB migration resource is missing: " & name)
            Using reader As New IO.StreamReader(stream, Encoding.UTF8, True)
                ' Line endings are normalised to LF and a leading BOM is dropped, so the checksum
                ' of the text stays the same however the resource file was saved.
                Return reader.ReadToEnd().Replace(vbCrLf, vbLf).TrimStart(ChrW(&HFEFF))
            End Using
        End Using
    End Function

    Public Sub InitializeDatabase()
        _paths.EnsureDirectories()
        ' A missing database next to an existing marker means a previous install was initialised,
        ' so a new empty file is not created over the loss.
        If Not IO.File.Exists(_paths.DatabaseFile) AndAlso IO.File.Exists(_paths.InitializedMarker) Then
            Throw New UserFriendlyException("기존 데이터베이스 파일이 없습니다. 새 DB로 덮어쓰지 않았습니다. 백업 복구 안내를 확인하세요.")
        End If

        Using connection = OpenFile(_paths.DatabaseFile, True, False)
            Dim tableCount = Convert.ToInt64(Sql.Scalar(connection, Nothing, "SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite_%'"))
            Dim metadataExists = Convert.ToInt64(Sql.Scalar(connection, Nothing, "SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name='AppMetadata'")) = 1
            ' Tables without AppMetadata mean a foreign or half-built file; it is rejected before
            ' any change is written.
            If tableCount > 0 AndAlso Not metadataExists Then
                Throw New UserFriendlyException("이 프로그램의 데이터베이스가 아니거나 초기화가 완전하지 않습니다. 원본 DB는 변경하지 않았습니다.")
            End If

            If CStr(Sql.Scalar(connection, Nothing, "PRAGMA quick_check")) <> "ok" Then
                Throw New UserFriendlyException("DB 무결성 검사에 실패했습니다. 원본을 보존하고 백업에서 복구하세요.")
            End If

            ' Setting journal_mode returns the mode actually in effect; anything other than wal
            ' means the location cannot hold WAL files.
            If Not String.Equals(CStr(Sql.Scalar(connection, Nothing, "PRAGMA journal_mode=WAL")), "wal", StringComparison.OrdinalIgnoreCase) Then
                Throw New UserFriendlyException("이 저장 위치에서 WAL 모드를 사용할 수 없습니다.")
            End If

            Dim migrationSql = InitialMigrationText()
            Dim checksum = FileHash.Sha256Text(migrationSql)
            If tableCount = 0 Then
                Using transaction = connection.BeginTransaction(IsolationLevel.Serializable)
                    Sql.Execute(connection, transaction, migrationSql)
                    Sql.Execute(connection, transaction,
                        "INSERT INTO SchemaVersions(VersionNo,MigrationName,Checksum,AppliedAt) VALUES(1,@n,@c,@t)",
                        "@n", "001_Initial", "@c", checksum, "@t", DbTime.UtcText())
                    transaction.Commit()
                End Using
            Else
                ' An existing file may still be at version 1, so the previous version is accepted
                ' here and upgraded below.
                ValidateSchema(connection, True)
            End If

            If Convert.ToInt32(Sql.Scalar(connection, Nothing, "SELECT MAX(VersionNo) FROM SchemaVersions")) < 2 Then
                ' A recovery copy is made only when the file held data before this call; a file
                ' just given migration 1 has nothing worth backing up.
                If tableCount > 0 Then
                    Dim recoveryFile = IO.Path.Combine(_paths.RecoveryDirectory, "BeforeSchema2_" & DateTime.UtcNow.ToString("yyyyMMdd_HHmmss") & "_" & Guid.NewGuid().ToString("N") & ".db")
                    Using recovery = OpenFile(recoveryFile, True, False)
                        connection.BackupDatabase(recovery, "main", "main", -1, Nothing, 0)
                        ' The recovery copy is validated before migration 2 runs, so a bad backup
                        ' stops the upgrade before anything changes.
                        ValidateSchema(recovery, True)
                    End Using
                End If

                Using transaction = connection.BeginTransaction(IsolationLevel.Serializable)
                    Dim migration2 = MigrationText(2)
                    Sql.Execute(connection, transaction, migration2)
                    Sql.Execute(connection, transaction,
                        "INSERT INTO SchemaVersions(VersionNo,MigrationName,Checksum,AppliedAt) VALUES(2,@n,@c,@t)",
                        "@n", "002_RentalWorkflow", "@c", FileHash.Sha256Text(migration2), "@t", DbTime.UtcText())
                    transaction.Commit()
                End Using
            End If
            ' After upgrading, exactly both versions must be recorded, with no previous version
            ' allowed.
            ValidateSchema(connection)
        End Using

        ' The marker is written last, so it exists only after a full successful initialisation.
        IO.File.WriteAllText(_paths.InitializedMarker, "RentalManagerPRO", New UTF8Encoding(False))
    End Sub

    Public Shared Sub ValidateSchema(connection As SQLiteConnection, Optional allowPrevious As Boolean = False)
        Dim applicationId = Convert.ToString(Sql.Scalar(connection, Nothing, "SELECT ApplicationId FROM AppMetadata WHERE Id=1"))
        If applicationId <> "RentalManagerPRO" Then Throw New UserFriendlyException("통합 렌탈 관리 PRO 데이터베이스가 아닙니다.")

        Dim versions = Sql.Table(connection, Nothing, "SELECT VersionNo,Checksum FROM SchemaVersions ORDER BY VersionNo")
        ' One or two version rows are accepted when allowPrevious is set, only two otherwise; zero
        ' or more than two are always rejected.
        If versions.Rows.Count = 0 OrElse versions.Rows.Count > 2 OrElse (Not allowPrevious AndAlso versions.Rows.Count <> 2) Then
            Throw New UserFriendlyException("프로그램과 DB 스키마 버전이 일치하지 않습니다. DB를 생성한 프로그램 버전을 사용하세요.")
        End If

        For i = 0 To versions.Rows.Count - 1
            ' Row i must hold version i+1 and the hash of the embedded script for that version;
            ' for example, the second row must be version 2 with the hash of the second migration
            ' text.
            If CInt(versions.Rows(i)("VersionNo")) <> i + 1 OrElse CStr(versions.Rows(i)("Checksum")) <> FileHash.Sha256Text(MigrationText(i + 1)) Then
                Throw New UserFriendlyException("DB 마이그레이션 기록이 원본 코드와 다릅니다. 적용된 SQL 파일을 임의 수정하지 마세요.")
            End If
        Next

        If CStr(Sql.Scalar(connection, Nothing, "PRAGMA quick_check")) <> "ok" Then Throw New UserFriendlyException("DB 무결성 검사에 실패했습니다.")
        ' foreign_key_check returns one row per broken reference, so any row at all fails
        ' validation.
        If Sql.Table(connection, Nothing, "PRAGMA foreign_key_check").Rows.Count <> 0 Then Throw New UserFriendlyException("DB 연결 관계 검사에 실패했습니다.")
    End Sub

    Public Function EngineVersion() As String
        Using connection = OpenConnection()
            Return CStr(Sql.Scalar(connection, Nothing, "SELECT sqlite_version()"))
        End Using
    End Function

    Public Sub CreateSnapshot(destinationFile As String)
        ' An existing destination is refused so a snapshot never overwrites an earlier file.
        If IO.File.Exists(destinationFile) Then Throw New IO.IOException("Snapshot destination already exists.")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(destinationFile))
        ' The lock keeps transactions from this instance out while the online backup copies every
        ' page in one step (-1).
        SyncLock _writeGate
            Using source = OpenConnection()
                Using destination = OpenFile(destinationFile, True, False)
                    source.BackupDatabase(destination, "main", "main", -1, Nothing, 0)
                    ' Switching the copy out of WAL mode keeps its data in the single destination
                    ' file rather than alongside a sidecar log.
                    Sql.Scalar(destination, Nothing, "PRAGMA journal_mode=DELETE")
                    ValidateSchema(destination)
                End Using
            End Using
        End SyncLock
    End Sub
End Class
End Namespace
