' Shared helpers build parameterised SQLite commands from name/value argument pairs and run them
' as non-queries, scalars or loaded DataTables, optionally inside a caller's transaction. Row
' readers convert column values into strings, longs and flags, and further helpers generate
' sequential document codes and write audit rows through the same Execute path.
Imports System.Data
Imports System.Data.SQLite
Imports System.Globalization
Imports RentalManager.Common

Namespace Database
Friend NotInheritable Class Sql
    Private Sub New()
    End Sub

    Public Shared Function Command(connection As SQLiteConnection, transaction As SQLiteTransaction, statement As String, ParamArray arguments() As Object) As SQLiteCommand
        ' Arguments alternate name, value; an odd count is rejected before any command is created.
        If arguments.Length Mod 2 <> 0 Then Throw New ArgumentException("SQL arguments must be name/value pairs.")
        Dim sqlCommand = connection.CreateCommand()
        sqlCommand.CommandText = statement
        sqlCommand.CommandTimeout = 5
        sqlCommand.Transaction = transaction
        For i = 0 To arguments.Length - 1 Step 2
            ' A Nothing value is sent as DBNull so the column receives SQL NULL.
            sqlCommand.Parameters.AddWithValue(CStr(arguments(i)), If(arguments(i + 1), DBNull.Value))
        Next
        Return sqlCommand
    End Function

    Public Shared Function Execute(connection As SQLiteConnection, transaction As SQLiteTransaction, statement As String, ParamArray arguments() As Object) As Integer
        Using sqlCommand = Command(connection, transaction, statement, arguments)
            Return sqlCommand.ExecuteNonQuery()
        End Using
    End Function

    Public Shared Function Scalar(connection As SQLiteConnection, transaction As SQLiteTransaction, statement As String, ParamArray arguments() As Object) As Object
        Using sqlCommand = Command(connection, transaction, statement, arguments)
            Return sqlCommand.ExecuteScalar()
        End Using
    End Function

    Public Shared Function Table(connection As SQLiteConnection, transaction As SQLiteTransaction, statement As String, ParamArray arguments() As Object) As DataTable
        Using sqlCommand = Command(connection, transaction, statement, arguments)
            Using reader = sqlCommand.ExecuteReader()
                Dim result As New DataTable() With {.Locale = CultureInfo.InvariantCulture}
                result.Load(reader)
                Return result
            End Using
        End Using
    End Function

    Public Shared Function Text(row As DataRow, columnName As String) As String
        ' A NULL column reads as an empty string, never Nothing.
        Return If(row.IsNull(columnName), "", Convert.ToString(row(columnName), CultureInfo.InvariantCulture))
    End Function

    Public Shared Function Number(row As DataRow, columnName As String) As Long
        ' A NULL column makes Convert.ToInt64 throw rather than return zero.
        Return Convert.ToInt64(row(columnName), CultureInfo.InvariantCulture)
    End Function

    Public Shared Function Flag(row As DataRow, columnName As String) As Boolean
        Return Number(row, columnName) <> 0
    End Function

    Public Shared Function EmptyToNull(value As String) As Object
        ' Blank or whitespace-only text is stored as NULL; other text is stored trimmed, so "  A1
        ' " becomes "A1".
        Return If(String.IsNullOrWhiteSpace(value), DBNull.Value, value.Trim())
    End Function

    Public Shared Sub ExpectSingle(affected As Integer)
        ' Zero rows (a stale or deleted record) and more than one row are both treated as
        ' failures.
        If affected <> 1 Then Throw New UserFriendlyException("데이터가 변경되었거나 존재하지 않습니다. 목록을 새로고침한 후 다시 처리하세요.")
    End Sub

    ''' <summary>
    ''' The row is seeded at 0 if missing, incremented, then read back within the caller's
    ''' transaction. With prefix "R" and a stored value of 2 the result is "R000003"; values past
    ''' 999999 simply get more digits, such as "R1234567".
    ''' </summary>
    Public Shared Function NextCode(connection As SQLiteConnection, transaction As SQLiteTransaction, prefix As String) As String
        Execute(connection, transaction, "INSERT OR IGNORE INTO DocumentSequences(Prefix,LastValue) VALUES(@p,0)", "@p", prefix)
        Execute(connection, transaction, "UPDATE DocumentSequences SET LastValue=LastValue+1 WHERE Prefix=@p", "@p", prefix)
        Dim value = Convert.ToInt64(Scalar(connection, transaction, "SELECT LastValue FROM DocumentSequences WHERE Prefix=@p", "@p", prefix))
        Return prefix & value.ToString("000000", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' An actorId or entityId of zero or less is stored as NULL rather than as the number.
    ''' </summary>
    Public Shared Sub Audit(connection As SQLiteConnection, transaction As SQLiteTransaction, actorId As Long, action As String, entity As String, entityId As Long, description As String)
        Execute(connection, transaction,
                "INSERT INTO AuditLogs(UserId,ActionType,EntityType,EntityId,Description) VALUES(@u,@a,@e,@i,@d)",
                "@u", If(actorId > 0, CType(actorId, Object), DBNull.Value), "@a", action, "@e", entity,
                "@i", If(entityId > 0, CType(entityId, Object), DBNull.Value), "@d", description)
    End Sub
End Class
End Namespace
