' Creates and restores zip backups of the application's data: a database snapshot plus the
' Attachments and Images trees, with each file's length and SHA-256 listed in a manifest. Backups
' are assembled in a staging folder under the recovery directory, zipped to a .tmp file and then
' renamed. Restore has two phases. QueueRestore validates an archive, takes a safety backup and
' parks the archive as pending.zip. ApplyPendingRestore later extracts and validates it again,
' records a journal and swaps whole folders, and the journal lets a later call roll back a swap
' that stopped midway.
Imports System.Data.SQLite
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization.Json
Imports System.Security.Cryptography
Imports RentalManager.Common
Imports RentalManager.Core
Imports RentalManager.Data.Database

Namespace Backup
    Public NotInheritable Class BackupService
        Private ReadOnly _database As DatabaseManager
        Private ReadOnly _paths As AppPaths
        Private ReadOnly _session As SessionContext
        ''' <summary>
        ''' Limits shared by backup creation and extraction: 512 MB per file, 2 GB in total and
        ''' 10,000 files, the figures quoted in the error messages.
        ''' </summary>
        Private Const MaximumFileSize As Long = 512L * 1024L * 1024L
        Private Const MaximumTotalSize As Long = 2L * 1024L * 1024L * 1024L
        Private Const MaximumFileCount As Integer = 10000
        ''' <summary>
        ''' Position matters: index i pairs with OriginalExists(i) in the restore journal, so
        ''' reordering would misread a journal written earlier.
        ''' </summary>
        Private Shared ReadOnly BusinessFolders As String() = {"Data", "Attachments", "Images"}
        ''' <summary>
        ''' A queued restore exists exactly when this file exists; QueueRestore refuses while it is
        ''' present and ApplyPendingRestore consumes it.
        ''' </summary>
        Private ReadOnly Property PendingFile As String
            Get
                Return Path.Combine(_paths.RecoveryDirectory, "pending.zip")
            End Get
        End Property
        ''' <summary>
        ''' Present only while a folder swap is in progress or was interrupted; its existence
        ''' triggers rollback.
        ''' </summary>
        Private ReadOnly Property JournalFile As String
            Get
                Return Path.Combine(_paths.RecoveryDirectory, "restore-journal.json")
            End Get
        End Property

        Public Sub New(database As DatabaseManager, paths As AppPaths, session As SessionContext)
            _database = database : _paths = paths : _session = session
        End Sub

        ''' <summary>
        ''' Automatic backups need a local user, manual ones a local administrator. Retention is
        ''' clamped to 1..365 (0 becomes 1, 1000 becomes 365), and pruning runs only after creation
        ''' returns without throwing.
        ''' </summary>
        Public Function CreateBackup(automatic As Boolean, retention As Integer) As String
            If automatic Then _session.RequireLocalUser() Else _session.RequireLocalAdministrator()
            Dim result = CreateInternal(If(automatic, "Auto", "Manual"), _paths.BackupDirectory)
            If automatic Then PruneAutomatic(Math.Max(1, Math.Min(365, retention)))
            Return result
        End Function

        ''' <summary>
        ''' Returns the final zip path. The name carries a millisecond timestamp plus 8 hex
        ''' characters of a new GUID, so two backups in the same millisecond still get different
        ''' names.
        ''' </summary>
        Private Function CreateInternal(prefix As String, destinationDirectory As String) As String
            Directory.CreateDirectory(destinationDirectory)
            Dim staging = Path.Combine(_paths.RecoveryDirectory, "backup-" & Guid.NewGuid().ToString("N"))
            Dim fileName = Path.Combine(destinationDirectory, prefix & "_" & DateTime.Now.ToString("yyyyMMdd_HHmmss_fff") & "_" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".zip")
            ' The archive is built under this name and renamed only when complete, so a failure
            ' never leaves a partial file under the final .zip name.
            Dim tempZip = fileName & ".tmp"
            Try
                Directory.CreateDirectory(staging)
                ' This path must match the "Data/RentalManager.db" entry that SafeArchivePath and
                ' ExtractAndValidate require.
                _database.CreateSnapshot(Path.Combine(staging, "Data", "RentalManager.db"))
                For Each folder In {"Attachments", "Images"}
                    Dim source = Path.Combine(_paths.RootDirectory, folder)
                    For Each sourceFile In SafeFiles(source)
                        ' Strips the source prefix and separator, e.g. source C:\R\Images and file
                        ' C:\R\Images\a\b.png give a\b.png.
                        Dim relative = sourceFile.Substring(source.Length).TrimStart(Path.DirectorySeparatorChar)
                        Dim destination = Path.Combine(staging, folder, relative)
                        Directory.CreateDirectory(Path.GetDirectoryName(destination))
                        File.Copy(sourceFile, destination, False)
                    Next
                Next
                Dim manifest As New BackupManifest With {.CreatedAtUtc = DbTime.UtcText()}
                Dim totalSize As Long = 0
                ' Sizes and hashes come from the staged copies, so the manifest describes exactly
                ' what gets zipped. The manifest is written after this loop, so it never lists
                ' itself; ExtractAndValidate relies on that.
                For Each stagedFile In SafeFiles(staging)
                    Dim size = New FileInfo(stagedFile).Length
                    totalSize += size
                    ' The count is checked before adding, so the 10,001st file fails. The total
                    ' includes the database snapshot.
                    If size > MaximumFileSize OrElse totalSize > MaximumTotalSize OrElse manifest.Files.Count >= MaximumFileCount Then Throw New UserFriendlyException("백업 한도를 초과했습니다. 파일당 512MB, 전체 2GB, 10,000파일까지 지원합니다.")
                    ' Stored with forward slashes, e.g. staging\Images\a\b.png becomes
                    ' Images/a/b.png, the form SafeArchivePath accepts.
                    manifest.Files.Add(New BackupFileRecord With {.RelativePath = stagedFile.Substring(staging.Length + 1).Replace("\", "/"), .Length = size, .Sha256 = FileHash.Sha256File(stagedFile)})
                Next
                WriteJson(Path.Combine(staging, "manifest.json"), manifest)
                ' Without the base directory, entries sit at the archive root (manifest.json,
                ' Data/..., Images/...), matching the restore whitelist.
                ZipFile.CreateFromDirectory(staging, tempZip, CompressionLevel.Optimal, False)
                File.Move(tempZip, fileName)
                Return fileName
            Finally
                DeleteTemporaryFile(tempZip)
                DeleteTemporaryDirectory(staging)
            End Try
        End Function

        ''' <summary>
        ''' Names embed yyyyMMdd_HHmmss_fff, so descending ordinal order is newest first and the
        ''' first retention files are kept. A file that cannot be deleted is skipped and is
        ''' considered again on the next prune.
        ''' </summary>
        Private Sub PruneAutomatic(retention As Integer)
            Dim files = New DirectoryInfo(_paths.BackupDirectory).GetFiles("Auto_*.zip").OrderByDescending(Function(item) item.Name, StringComparer.Ordinal).ToArray()
            For Each item In files.Skip(retention)
                Try
                    item.Delete()
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Order: copy the archive, validate the copy rather than the caller's file, take a
        ''' "BeforeRestore" backup, then rename the copy to pending.zip. A failure at any step
        ''' removes the copy and queues nothing.
        ''' </summary>
        Public Sub QueueRestore(backupFile As String)
            _session.RequireAdministrator()
            Dim verification = Path.Combine(_paths.RecoveryDirectory, "verify-" & Guid.NewGuid().ToString("N"))
            Dim temporaryPending = PendingFile & ".tmp"
            If File.Exists(PendingFile) Then Throw New UserFriendlyException("이미 복원이 예약되어 있습니다. 프로그램을 종료한 뒤 다시 실행하세요.")
            Try
                File.Copy(backupFile, temporaryPending, False)
                ExtractAndValidate(temporaryPending, verification)
                ' The safety backup goes to the recovery directory, so PruneAutomatic, which only
                ' scans the backup directory for Auto_*.zip, never removes it.
                CreateInternal("BeforeRestore", _paths.RecoveryDirectory)
                File.Move(temporaryPending, PendingFile)
            Finally
                DeleteTemporaryFile(temporaryPending)
                DeleteTemporaryDirectory(verification)
            End Try
        End Sub

        ''' <summary>
        ''' Returns an empty string when nothing is queued or left over, the recovery message if
        ''' only a rollback happened, or the success message. A leftover journal is rolled back
        ''' first, and its pending archive is moved aside so the same archive is not retried
        ''' automatically.
        ''' </summary>
        Public Function ApplyPendingRestore() As String
            Directory.CreateDirectory(_paths.RecoveryDirectory)
            Dim recoveryMessage = ""
            If File.Exists(JournalFile) Then
                RollbackInterruptedRestore()
                PreserveFailedPending()
                recoveryMessage = "중단된 복원 작업을 취소하고 기존 데이터를 복구했습니다."
            End If
            If Not File.Exists(PendingFile) Then Return recoveryMessage
            Dim staging = Path.Combine(_paths.RecoveryDirectory, "restore-" & Guid.NewGuid().ToString("N"))
            Dim original = Path.Combine(_paths.RecoveryDirectory, "Original_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & "_" & Guid.NewGuid().ToString("N"))
            Try
                ExtractAndValidate(PendingFile, staging)
                Directory.CreateDirectory(original)
                Dim journal As New RestoreJournal With {.OriginalDirectory = original}
                ' Every live folder is checked for a reparse point and its existence recorded
                ' before anything moves, so a failed check leaves data untouched; the catch then
                ' finds no journal and only moves the pending archive aside.
                For Each folder In BusinessFolders
                    Dim liveFolder = Path.Combine(_paths.RootDirectory, folder)
                    If Directory.Exists(liveFolder) AndAlso ((File.GetAttributes(liveFolder) And FileAttributes.ReparsePoint) <> 0) Then Throw New UserFriendlyException("데이터 폴더가 연결 폴더입니다. 복원을 중단했습니다.")
                    journal.OriginalExists.Add(Directory.Exists(liveFolder))
                Next
                ' Written before the first move: from here on, a crash leaves the journal for the
                ' next call to roll back.
                WriteJson(JournalFile, journal)
                For Each folder In BusinessFolders
                    Dim live = Path.Combine(_paths.RootDirectory, folder)
                    Dim originalFolder = Path.Combine(original, folder)
                    Dim restored = Path.Combine(staging, folder)
                    ' Live data moves into the original folder, then the restored folder takes its
                    ' place; an archive without, say, Images entries yields an empty live Images
                    ' folder.
                    If Directory.Exists(live) Then Directory.Move(live, originalFolder)
                    If Directory.Exists(restored) Then
                        Directory.Move(restored, live)
                    Else
                        Directory.CreateDirectory(live)
                    End If
                Next
                ' Checks the now-live database; a failure lands in the catch and rolls the folders
                ' back.
                Using connection = DatabaseManager.OpenFile(_paths.DatabaseFile, False, True)
                    DatabaseManager.ValidateSchema(connection, True)
                End Using
                File.WriteAllText(_paths.InitializedMarker, "RentalManagerPRO")
                File.Delete(PendingFile)
                ' The journal is deleted last, so a crash just before this line makes the next
                ' call roll back even this otherwise finished restore.
                File.Delete(JournalFile)
                Return "백업 복원이 완료되었습니다. 복원한 백업에 저장된 계정으로 로그인하세요. 기존 데이터는 Recovery 폴더에 보존했습니다."
            Catch ex As Exception
                If File.Exists(JournalFile) Then RollbackInterruptedRestore()
                PreserveFailedPending()
                Throw New UserFriendlyException("백업 복원에 실패했습니다. 기존 데이터 보존본과 Recovery 폴더를 확인하세요. " & ex.Message, ex)
            Finally
                DeleteTemporaryDirectory(staging)
            End Try
        End Function

        ''' <summary>
        ''' The journal must point inside the recovery directory; the appended separator stops a
        ''' sibling such as "RecoveryX" from passing the prefix test. It must also hold one flag per
        ''' business folder.
        ''' </summary>
        Private Sub RollbackInterruptedRestore()
            Dim journal = ReadJson(Of RestoreJournal)(JournalFile)
            Dim recoveryRoot = Path.GetFullPath(_paths.RecoveryDirectory).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim originalRoot = Path.GetFullPath(journal.OriginalDirectory)
            If Not originalRoot.StartsWith(recoveryRoot, StringComparison.OrdinalIgnoreCase) OrElse journal.OriginalExists Is Nothing OrElse journal.OriginalExists.Count <> BusinessFolders.Length Then Throw New UserFriendlyException("복원 작업 기록이 올바르지 않습니다. 원본 데이터를 수정하지 않았습니다.")
            For index = 0 To BusinessFolders.Length - 1
                Dim folder = BusinessFolders(index)
                Dim saved = Path.Combine(originalRoot, folder)
                Dim live = Path.Combine(_paths.RootDirectory, folder)
                ' A saved copy means the folder was moved: whatever is live is parked under
                ' Failed_ and the saved copy returns. With no saved copy and no original folder, a
                ' live folder was created by the restore and is parked. If the folder existed but
                ' was never moved, the live one is already the original and stays.
                If Directory.Exists(saved) Then
                    If Directory.Exists(live) Then Directory.Move(live, Path.Combine(_paths.RecoveryDirectory, "Failed_" & Guid.NewGuid().ToString("N") & "_" & folder))
                    Directory.Move(saved, live)
                ElseIf Not journal.OriginalExists(index) AndAlso Directory.Exists(live) Then
                    Directory.Move(live, Path.Combine(_paths.RecoveryDirectory, "Failed_" & Guid.NewGuid().ToString("N") & "_" & folder))
                End If
            Next
            ' Deleted only after every folder is handled; an exception leaves the journal for
            ' another attempt.
            File.Delete(JournalFile)
        End Sub

        Private Sub PreserveFailedPending()
            ' The unique name keeps the archive but means it is no longer queued.
            If File.Exists(PendingFile) Then File.Move(PendingFile, Path.Combine(_paths.RecoveryDirectory, "FailedRestore_" & Guid.NewGuid().ToString("N") & ".zip"))
        End Sub

        ''' <summary>
        ''' Rejects rooted paths, colons, NUL, empty segments ("a//b", a trailing slash), "." and
        ''' "..", and segments ending in a dot or space, then allows only the four known locations.
        ''' For example, "Images/../Data/x" fails on "..", and a bare "Attachments/" fails on its
        ''' empty last segment.
        ''' </summary>
        Private Shared Function SafeArchivePath(entryName As String) As String
            Dim normalized = entryName.Replace("\", "/")
            If normalized.StartsWith("/", StringComparison.Ordinal) OrElse normalized.Contains(":") OrElse normalized.IndexOf(ChrW(0)) >= 0 Then Throw New UserFriendlyException("백업에 허용되지 않은 경로가 있습니다.")
            Dim parts = normalized.Split("/"c)
            If parts.Any(Function(part) part = ".." OrElse part = "." OrElse part.Length = 0 OrElse part.EndsWith(".", StringComparison.Ordinal) OrElse part.EndsWith(" ", StringComparison.Ordinal)) Then Throw New UserFriendlyException("백업 경로 검증에 실패했습니다.")
            If normalized <> "manifest.json" AndAlso normalized <> "Data/RentalManager.db" AndAlso Not normalized.StartsWith("Attachments/", StringComparison.Ordinal) AndAlso Not normalized.StartsWith("Images/", StringComparison.Ordinal) Then
                Throw New UserFriendlyException("백업에 알 수 없는 파일이 포함되어 있습니다.")
            End If
            Return normalized
        End Function

        ''' <summary>
        ''' The destination must be absent or empty. Extraction enforces the limits first, then the
        ''' manifest is checked against the extracted files, and finally the database schema and
        ''' recorded version.
        ''' </summary>
        Public Shared Sub ExtractAndValidate(archiveFile As String, destinationDirectory As String)
            If Directory.Exists(destinationDirectory) AndAlso Directory.EnumerateFileSystemEntries(destinationDirectory).Any() Then Throw New IOException("Validation directory must be empty.")
            Directory.CreateDirectory(destinationDirectory)
            Dim entryNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim actualTotal As Long = 0
            Dim manifest As BackupManifest
            Dim manifestPaths As HashSet(Of String)
            Using archive = ZipFile.OpenRead(archiveFile)
                If archive.Entries.Count > 10020 Then Throw New UserFriendlyException("백업 파일 수가 한도를 초과했습니다.")
                For Each entry In archive.Entries
                    ' Directory entries are skipped and take no part in the duplicate or count
                    ' checks.
                    If entry.FullName.EndsWith("/", StringComparison.Ordinal) AndAlso entry.Length = 0 Then Continue For
                    Dim safeName = SafeArchivePath(entry.FullName)
                    ' The comparison ignores case, so names differing only in case count as
                    ' duplicates.
                    If Not entryNames.Add(safeName) Then Throw New UserFriendlyException("백업에 중복 경로가 있습니다.")
                    ' The declared size is checked before extraction and then again against the
                    ' bytes actually read below.
                    actualTotal += entry.Length
                    If entry.Length > MaximumFileSize OrElse actualTotal > MaximumTotalSize Then Throw New UserFriendlyException("백업 크기가 한도를 초과했습니다.")
                    Dim destination = Path.Combine(destinationDirectory, safeName.Replace("/"c, Path.DirectorySeparatorChar))
                    Directory.CreateDirectory(Path.GetDirectoryName(destination))
                    Using source = entry.Open()
                        ' CreateNew never overwrites; together with the duplicate check, each file
                        ' is written once.
                        Using target As New FileStream(destination, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                            Dim buffer(81919) As Byte, written As Long = 0
                            While True
                                Dim read = source.Read(buffer, 0, buffer.Length)
                                If read = 0 Then Exit While
                                written += read
                                ' Stops as soon as the stream yields more than declared; a
                                ' shortfall is caught after the loop.
                                If written > entry.Length OrElse written > MaximumFileSize Then Throw New UserFriendlyException("백업의 실제 압축 해제 크기가 허용 범위를 초과했습니다.")
                                target.Write(buffer, 0, read)
                            End While
                            If written <> entry.Length Then Throw New UserFriendlyException("백업 파일의 크기 정보가 일치하지 않습니다.")
                        End Using
                    End Using
                Next
            End Using
            If Not entryNames.Contains("manifest.json") OrElse Not entryNames.Contains("Data/RentalManager.db") Then Throw New UserFriendlyException("백업 DB 또는 검증 목록이 없습니다.")
            manifest = ReadJson(Of BackupManifest)(Path.Combine(destinationDirectory, "manifest.json"))
            ' Accepts only FormatVersion 1 and SchemaVersion 1 or 2 for this application ID.
            If manifest Is Nothing OrElse manifest.ApplicationId <> "RentalManagerPRO" OrElse manifest.FormatVersion <> 1 OrElse manifest.SchemaVersion < 1 OrElse manifest.SchemaVersion > 2 OrElse manifest.Files Is Nothing Then Throw New UserFriendlyException("지원하지 않는 백업 형식 또는 스키마 버전입니다.")
            manifestPaths = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each record In manifest.Files
                Dim relativePath = SafeArchivePath(record.RelativePath)
                ' Each listed path must pass the whitelist, must not be the manifest, must be
                ' unique and must exist in the archive; its extracted length and hash must then
                ' match.
                If relativePath = "manifest.json" OrElse Not manifestPaths.Add(relativePath) OrElse Not entryNames.Contains(relativePath) Then Throw New UserFriendlyException("백업 검증 목록이 실제 파일과 다릅니다.")
                Dim existing = Path.Combine(destinationDirectory, relativePath.Replace("/"c, Path.DirectorySeparatorChar))
                If New FileInfo(existing).Length <> record.Length OrElse Not String.Equals(FileHash.Sha256File(existing), record.Sha256, StringComparison.OrdinalIgnoreCase) Then Throw New UserFriendlyException("백업 파일이 손상되었거나 변경되었습니다: " & relativePath)
            Next
            ' The manifest lists every entry but itself, e.g. three files plus manifest.json give
            ' 4 entries and 3 records; since each record matched an entry, any extra unlisted
            ' entry breaks the equality.
            If manifestPaths.Count + 1 <> entryNames.Count Then Throw New UserFriendlyException("백업에 검증되지 않은 파일이 있습니다.")
            Using connection = DatabaseManager.OpenFile(Path.Combine(destinationDirectory, "Data", "RentalManager.db"), False, True)
                DatabaseManager.ValidateSchema(connection, True)
                ' The highest applied schema version in the database must equal the version the
                ' manifest claims.
                If Convert.ToInt32(Sql.Scalar(connection, Nothing, "SELECT MAX(VersionNo) FROM SchemaVersions")) <> manifest.SchemaVersion Then Throw New UserFriendlyException("백업의 스키마 기록이 일치하지 않습니다.")
            End Using
        End Sub

        ''' <summary>
        ''' Serializes to a uniquely named temp file, flushes it to disk and then renames it.
        ''' File.Move does not overwrite, so the target must not exist yet; the manifest's staging
        ''' folder is new, and the journal was deleted by rollback or never existed.
        ''' </summary>
        Private Shared Sub WriteJson(Of T)(fileName As String, value As T)
            Dim temporaryFile = fileName & "." & Guid.NewGuid().ToString("N") & ".tmp"
            Try
                Using stream As New FileStream(temporaryFile, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                    Dim serializer As New DataContractJsonSerializer(GetType(T))
                    serializer.WriteObject(stream, value)
                    stream.Flush(True)
                End Using
                File.Move(temporaryFile, fileName)
            Finally
                DeleteTemporaryFile(temporaryFile)
            End Try
        End Sub

        Private Shared Function ReadJson(Of T)(fileName As String) As T
            Using stream = File.OpenRead(fileName)
                Dim serializer As New DataContractJsonSerializer(GetType(T))
                Return CType(serializer.ReadObject(stream), T)
            End Using
        End Function

        ''' <summary>
        ''' Best effort: IO and access errors are ignored so cleanup never masks the real failure.
        ''' </summary>
        Private Shared Sub DeleteTemporaryFile(fileName As String)
            Try
                If File.Exists(fileName) Then File.Delete(fileName)
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End Sub

        Private Shared Sub DeleteTemporaryDirectory(directoryName As String)
            Try
                If Directory.Exists(directoryName) Then Directory.Delete(directoryName, True)
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End Sub

        ''' <summary>
        ''' Enumerates lazily and recursively; a missing directory yields nothing. Each call checks
        ''' its own root for a reparse point, so linked subfolders are caught when the recursion
        ''' reaches them. Exceptions surface during enumeration inside CreateInternal's Try, so
        ''' staging is still cleaned up.
        ''' </summary>
        Private Shared Iterator Function SafeFiles(directoryName As String) As IEnumerable(Of String)
            If Directory.Exists(directoryName) Then
                If (File.GetAttributes(directoryName) And FileAttributes.ReparsePoint) <> 0 Then Throw New UserFriendlyException("연결 폴더는 백업에 사용할 수 없습니다.")
                For Each fileName In Directory.GetFiles(directoryName)
                    If (File.GetAttributes(fileName) And FileAttributes.ReparsePoint) <> 0 Then Throw New UserFriendlyException("연결 파일은 백업에 사용할 수 없습니다.")
                    Yield fileName
                Next
                For Each folder In Directory.GetDirectories(directoryName)
                    For Each child As String In SafeFiles(folder)
                        Yield child
                    Next
                Next
            End If
        End Function
    End Class
End Namespace
