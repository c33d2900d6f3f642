' Defines the data-contract shapes for a backup: a manifest with format, application and schema
' identifiers, a creation time and one record per file (length and SHA-256), plus an internal
' journal used during restore.
Imports System.Runtime.Serialization

Namespace Backup
<DataContract>
Public Class BackupManifest
    <DataMember> Public Property FormatVersion As Integer = 1
    <DataMember> Public Property ApplicationId As String = "RentalManagerPRO"
    <DataMember> Public Property SchemaVersion As Integer = 2
    ''' <summary>
    ''' The timestamp is stored as a string, so its format is set by the code that fills it, not by
    ''' the serializer.
    ''' </summary>
    <DataMember> Public Property CreatedAtUtc As String
    <DataMember> Public Property Files As New List(Of BackupFileRecord)
End Class

<DataContract>
Public Class BackupFileRecord
    <DataMember> Public Property RelativePath As String
    <DataMember> Public Property Length As Long
    <DataMember> Public Property Sha256 As String
End Class

<DataContract>
Friend Class RestoreJournal
    <DataMember> Public Property OriginalDirectory As String
    <DataMember> Public Property OriginalExists As New List(Of Boolean)
End Class
End Namespace
