Imports System.Globalization
Imports System.IO

Namespace Global.RentalManager.Common
''' <summary>
''' Appends errors to one log file a day under Logs. Each entry starts with a line "time	code	kind"
''' followed by the message and stack trace, indented.
''' </summary>
Public NotInheritable Class AppLogger
    Private ReadOnly _paths As AppPaths
    Private ReadOnly _sync As New Object()

    Public Sub New(paths As AppPaths)
        _paths = paths
    End Sub

    Private Function TodayFile() As String
        Return Path.Combine(_paths.LogDirectory, "error-" & Date.Now.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & ".log")
    End Function

    ''' <summary>
    ''' Never throws: a log that cannot be written is skipped.
    ''' </summary>
    Public Sub WriteError(code As String, exception As Exception)
        Try
            Dim entry = Date.Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture) & vbTab & code & vbTab & exception.GetType().FullName & Environment.NewLine &
                        String.Concat(exception.ToString().Split({vbCrLf, vbLf}, StringSplitOptions.None).Select(Function(line) "    " & line & Environment.NewLine))
            SyncLock _sync
                Directory.CreateDirectory(_paths.LogDirectory)
                File.AppendAllText(TodayFile(), entry)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Today's error times, codes and kinds, without messages or stack traces.
    ''' </summary>
    Public Function RecentDiagnostics() As String
        Dim file = TodayFile()
        SyncLock _sync
            If Not IO.File.Exists(file) Then Return ""
            Return String.Join(Environment.NewLine, IO.File.ReadAllLines(file).Where(Function(line) line.Length > 0 AndAlso Not line.StartsWith(" ", StringComparison.Ordinal)).Select(Function(line) line.Replace(vbTab, " ")))
        End SyncLock
    End Function
End Class
End Namespace
