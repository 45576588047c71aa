' Persists and looks up apply-changes receipts in a SQLite table keyed by request ID, so a
' repeated request can be matched to its earlier outcome. ComputeFingerprint hashes a canonical
' copy of the request. Store creates the table when needed inside the caller's transaction and
' inserts the fingerprint with the serialized result. Find reads the pair back and deserializes
' the result. All three use the contract's JSON options, so stored results and fingerprints follow
' the same serialization rules.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

Namespace Automation

    ''' <summary>
    ''' Receipts of apply-changes requests, kept in the project database so they survive a
    ''' restart. As in AutomationRequestLedger, a request ID is bound to the fingerprint of its
    ''' arguments and to the JSON of its result.
    ''' </summary>
    Friend NotInheritable Class ProjectChangeReceiptStore
        ''' <summary>
        ''' Find passes this name to the table-existence check, so it must match the literal table
        ''' name in the SQL strings below.
        ''' </summary>
        Public Const TableName As String = "AutomationRequestReceipts"

        ''' <summary>
        ''' Store runs this on every call, and IF NOT EXISTS makes the repeats harmless. RequestId
        ''' as primary key allows one receipt per ID.
        ''' </summary>
        Private Const CreateTableSql As String = "
CREATE TABLE IF NOT EXISTS AutomationRequestReceipts (
    RequestId TEXT NOT NULL PRIMARY KEY,
    Fingerprint TEXT NOT NULL,
    ResultJson TEXT NOT NULL,
    CompletedAtUtc TEXT NOT NULL
);"

        ''' <summary>
        ''' Private constructor: the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The row Find reads back: the stored fingerprint, to compare with a new request's, and
        ''' the deserialized earlier result.
        ''' </summary>
        Friend NotInheritable Class Receipt
            Public Property Fingerprint As String
            Public Property Result As ProjectChangesResult
        End Class

        ''' <summary>
        ''' SHA-256 of the request's contract JSON, with the project path in its normalized form.
        ''' </summary>
        Public Shared Function ComputeFingerprint(request As ProjectChangesRequest, normalizedProjectPath As String) As String
            ' The canonical copy holds the GUID trimmed and lower-cased, the request ID trimmed
            ' and the caller's normalized path, so casing or spacing of the GUID does not change
            ' the hash. A null GUID or ID counts as empty. Changes go in as given, so their order
            ' and content do change the hash.
            Dim canonical As New ProjectChangesRequest With {
                .ProjectPath = normalizedProjectPath,
                .ProjectGuid = If(request.ProjectGuid, String.Empty).Trim().ToLowerInvariant(),
                .RequestId = If(request.RequestId, String.Empty).Trim(),
                .DryRun = request.DryRun,
                .Changes = request.Changes
            }
            Dim json = JsonSerializer.Serialize(canonical, AutomationContract.CreateJsonSerializerOptions())
            ' Hex of the 32-byte SHA-256 digest, lower-cased, so the result is always 64
            ' characters.
            Return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(json))).ToLowerInvariant()
        End Function

        Public Shared Function Find(connection As SQLiteConnection, requestId As String) As Receipt
            ' The table may not exist before the first receipt is stored. Returning Nothing here
            ' lets callers treat that as no receipt rather than a query error.
            If Not DossierSequenceAnnotationStore.TableExists(connection, TableName) Then Return Nothing
            Using command As New SQLiteCommand("SELECT Fingerprint, ResultJson FROM AutomationRequestReceipts WHERE RequestId=@RequestId;", connection)
                command.Parameters.AddWithValue("@RequestId", requestId)
                Using reader = command.ExecuteReader()
                    ' With no row for this ID the result is Nothing, the same as with a missing
                    ' table.
                    If Not reader.Read() Then Return Nothing
                    Return New Receipt With {
                        .Fingerprint = Convert.ToString(reader("Fingerprint"), CultureInfo.InvariantCulture),
                        .Result = JsonSerializer.Deserialize(Of ProjectChangesResult)(
                            Convert.ToString(reader("ResultJson"), CultureInfo.InvariantCulture),
                            AutomationContract.CreateJsonSerializerOptions())
                    }
                End Using
            End Using
        End Function

        Public Shared Sub Store(connection As SQLiteConnection, transaction As SQLiteTransaction, requestId As String, fingerprint As String, result As ProjectChangesResult)
            ' Creating the table inside the caller's transaction ties its creation to the same
            ' commit or rollback as the receipt.
            Using command As New SQLiteCommand(CreateTableSql, connection, transaction)
                command.ExecuteNonQuery()
            End Using
            ' This is a plain INSERT, so a second receipt with the same RequestId fails on the
            ' primary key instead of replacing the first.
            Using command As New SQLiteCommand("INSERT INTO AutomationRequestReceipts (RequestId, Fingerprint, ResultJson, CompletedAtUtc) VALUES (@RequestId, @Fingerprint, @ResultJson, @CompletedAtUtc);", connection, transaction)
                command.Parameters.AddWithValue("@RequestId", requestId)
                command.Parameters.AddWithValue("@Fingerprint", fingerprint)
                command.Parameters.AddWithValue("@ResultJson", JsonSerializer.Serialize(result, AutomationContract.CreateJsonSerializerOptions()))
                ' Completion time of a UTC value in the culture-independent round-trip "O" format.
                command.Parameters.AddWithValue("@CompletedAtUtc", Date.UtcNow.ToString("O", CultureInfo.InvariantCulture))
                command.ExecuteNonQuery()
            End Using
        End Sub
    End Class

End Namespace
