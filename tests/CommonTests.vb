Imports System.IO
Imports RentalManager.Common
Imports Xunit

Public Class CommonTests
    <Fact>
    Public Sub PasswordDigestVerifiesOnlyItsOwnPassword()
        ' Each digest verifies only the password it was made from.
        Dim digest = PasswordHasher.Create("secret-12")
        Assert.True(PasswordHasher.Verify("secret-12", digest))
        Assert.False(PasswordHasher.Verify("secret-13", digest))
        ' Digests are salted: hashing the same password twice gives different hashes.
        Assert.NotEqual(digest.Hash, PasswordHasher.Create("secret-12").Hash)
    End Sub

    ''' <summary>
    ''' The refused cases are five characters, 33 characters, an inner space and empty text. Both
    ''' the validator and Create apply the rule.
    ''' </summary>
    <Theory>
    <InlineData("12345")>
    <InlineData("123456789012345678901234567890123")>
    <InlineData("with space")>
    <InlineData("")>
    Public Sub PasswordRuleRefuses(password As String)
        Assert.Throws(Of UserFriendlyException)(Sub() PasswordHasher.ValidatePassword(password, "비밀번호"))
        Assert.Throws(Of UserFriendlyException)(Function() PasswordHasher.Create(password))
    End Sub

    <Fact>
    Public Sub PasswordConfirmationMustMatch()
        PasswordHasher.ValidatePasswordConfirmation("secret-12", "secret-12", "비밀번호")
        Assert.Throws(Of UserFriendlyException)(Sub() PasswordHasher.ValidatePasswordConfirmation("secret-12", "secret-21", "비밀번호"))
    End Sub

    <Fact>
    Public Sub DbTimeRoundTripsAndRefusesOtherText()
        ' A UTC moment is stored as text to the second and parses back to the same value. Display
        ' converts to local time without seconds, and text that is not a time raises
        ' FormatException.
        Dim moment = New Date(2026, 3, 4, 5, 6, 7, DateTimeKind.Utc)
        Dim text = DbTime.UtcText(moment)
        Assert.Equal("2026-03-04 05:06:07", text)
        Assert.Equal(moment, DbTime.ParseUtc(text))
        Assert.Equal(moment.ToLocalTime().ToString("yyyy-MM-dd HH:mm"), DbTime.ToLocalDisplay(text))
        Assert.Throws(Of FormatException)(Function() DbTime.ToLocalDisplay("어제"))
    End Sub

    <Fact>
    Public Sub InstanceLockRefusesSecondHolder()
        ' Only one holder per root folder at a time; once the first lock is disposed, it can be
        ' taken again.
        Dim paths = New AppPaths(TestFolder.Create())
        Using paths.AcquireInstanceLock()
            Assert.Throws(Of UserFriendlyException)(Function() paths.AcquireInstanceLock())
        End Using
        paths.AcquireInstanceLock().Dispose()
    End Sub

    <Fact>
    Public Sub DiagnosticsHoldTodaysErrorWithoutItsMessage()
        Dim logger = New AppLogger(New AppPaths(TestFolder.Create()))
        ' The log keeps the area and the exception type but leaves out the exception's message,
        ' which can hold customer data.
        logger.WriteError("BACKUP", New InvalidOperationException("고객 홍길동 비밀정보"))
        Dim diagnostics = logger.RecentDiagnostics()
        Assert.Contains("BACKUP", diagnostics)
        Assert.Contains("InvalidOperationException", diagnostics)
        Assert.DoesNotContain("홍길동", diagnostics)
    End Sub
End Class

Public Module TestFolder
    ''' <summary>
    ''' Each call gives a new empty folder under the temp directory, named by a fresh GUID so tests
    ''' never share files.
    ''' </summary>
    Public Function Create() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "rm-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function
End Module
