Imports System.IO
Imports System.IO.Compression
Imports RentalManager.Common
Imports RentalManager.Core
Imports RentalManager.Data.Backup
Imports Xunit

Public Class BackupTests
    ''' <summary>
    ''' Writes a small contract file into the attachments folder so backups and restores carry
    ''' something besides the database.
    ''' </summary>
    Private Shared Function Attachment(store As Store) As String
        Dim file = Path.Combine(store.Paths.RootDirectory, "Attachments", "contract.txt")
        IO.File.WriteAllText(file, "계약서 사본")
        Return file
    End Function

    <Fact>
    Public Sub ManualBackupHoldsDatabaseAndAttachmentsForAdministratorsOnly()
        Dim store As New Store()
        Attachment(store)
        ' A manual backup's name starts with Manual_, and it unpacks to both the database and the
        ' attachment.
        Dim backup = store.Backups.CreateBackup(False, 30)
        Assert.StartsWith("Manual_", Path.GetFileName(backup))
        Dim check = Path.Combine(TestFolder.Create(), "check")
        BackupService.ExtractAndValidate(backup, check)
        Assert.True(File.Exists(Path.Combine(check, "Data", "RentalManager.db")))
        Assert.Equal("계약서 사본", File.ReadAllText(Path.Combine(check, "Attachments", "contract.txt")))
        ' After switching to staff, the same backup call is refused.
        store.SignInStaff()
        Assert.Throws(Of UserFriendlyException)(Function() store.Backups.CreateBackup(False, 30))
    End Sub

    <Fact>
    Public Sub AutomaticBackupsKeepTheNewestOnly()
        Dim store As New Store()
        ' A manual backup with retention 1 is made first, to show that automatic pruning leaves it
        ' alone.
        Dim manual = store.Backups.CreateBackup(False, 1)
        Dim made As New List(Of String)
        ' Makes four automatic backups with retention 2, so the first two are pruned and the last
        ' two remain. The short pause separates the creations so that sorting the names matches
        ' the order they were made.
        For i = 1 To 4
            made.Add(store.Backups.CreateBackup(True, 2))
            Threading.Thread.Sleep(5)
        Next
        Dim kept = Directory.GetFiles(store.Paths.BackupDirectory, "Auto_*.zip").OrderBy(Function(f) f).ToArray()
        Assert.Equal(made.Skip(2).ToArray(), kept)
        Assert.True(File.Exists(manual))
    End Sub

    <Fact>
    Public Sub QueuedRestoreBringsBackTheEarlierData()
        Dim store As New Store()
        store.AddCustomer("복원될 고객")
        Dim backup = store.Backups.CreateBackup(False, 30)
        store.AddCustomer("사라질 고객")
        Attachment(store)
        ' A second queue of the same backup while one is already pending is refused.
        store.Backups.QueueRestore(backup)
        Assert.Throws(Of UserFriendlyException)(Sub() store.Backups.QueueRestore(backup))

        ' Applying brings back the state from before the second customer and the attachment were
        ' added. The replaced data and attachments are kept under one Original_ folder, and a
        ' second apply with nothing pending returns an empty message.
        Assert.StartsWith("백업 복원이 완료되었습니다", store.Backups.ApplyPendingRestore())
        ' The database is initialized again on the restored file before it is queried.
        store.Database.InitializeDatabase()
        Assert.Equal(1, store.Catalog.ReadList(CatalogList.Customers, "복원될", False).Rows.Count)
        Assert.Equal(0, store.Catalog.ReadList(CatalogList.Customers, "사라질", False).Rows.Count)
        Assert.False(File.Exists(Path.Combine(store.Paths.RootDirectory, "Attachments", "contract.txt")))
        Dim original = Directory.GetDirectories(store.Paths.RecoveryDirectory, "Original_*").Single()
        Assert.True(File.Exists(Path.Combine(original, "Attachments", "contract.txt")))
        Assert.True(File.Exists(Path.Combine(original, "Data", "RentalManager.db")))
        Assert.Equal("", store.Backups.ApplyPendingRestore())
    End Sub

    <Theory>
    <InlineData("Attachments/contract.txt")>
    <InlineData("Other/extra.txt")>
    Public Sub TamperedBackupIsNotQueued(entryName As String)
        Dim store As New Store()
        Attachment(store)
        Dim backup = store.Backups.CreateBackup(False, 30)
        ' Rewrites or adds one entry in the archive: a changed attachment, or a file the backup
        ' never held. Either must make queueing fail and leave no pending file.
        Using archive = ZipFile.Open(backup, ZipArchiveMode.Update)
            Dim existing = archive.GetEntry(entryName)
            If existing IsNot Nothing Then existing.Delete()
            Using writer As New StreamWriter(archive.CreateEntry(entryName).Open())
                writer.Write("계약서 사봄")
            End Using
        End Using
        Assert.Throws(Of UserFriendlyException)(Sub() store.Backups.QueueRestore(backup))
        Assert.False(File.Exists(Path.Combine(store.Paths.RecoveryDirectory, "pending.zip")))
    End Sub

    <Fact>
    Public Sub InterruptedRestoreIsRolledBack()
        Dim store As New Store()
        store.AddCustomer("원래 고객")
        ' Simulates a restore that stopped halfway. The live Data folder is moved into an
        ' Original_ folder, a half-written database is put in its place, and a journal naming that
        ' folder is left in the recovery directory.
        Dim original = Path.Combine(store.Paths.RecoveryDirectory, "Original_interrupted")
        Directory.CreateDirectory(original)
        Dim live = Path.Combine(store.Paths.RootDirectory, "Data")
        Directory.Move(live, Path.Combine(original, "Data"))
        Directory.CreateDirectory(live)
        File.WriteAllText(Path.Combine(live, "RentalManager.db"), "반쯤 복원된 파일")
        File.WriteAllText(Path.Combine(store.Paths.RecoveryDirectory, "restore-journal.json"),
                          "{""OriginalDirectory"":""" & original.Replace("\", "\\") & """,""OriginalExists"":[true,true,true]}")

        ' Applying notices the journal, puts the original data back and sets the half-written
        ' folder aside as Failed_*_Data, so the first customer is found again.
        Assert.Contains("중단된 복원", store.Backups.ApplyPendingRestore())
        store.Database.InitializeDatabase()
        Assert.Equal(1, store.Catalog.ReadList(CatalogList.Customers, "원래", False).Rows.Count)
        Assert.Single(Directory.GetDirectories(store.Paths.RecoveryDirectory, "Failed_*_Data"))
    End Sub
End Class
