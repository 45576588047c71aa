' Holds the rules and storage for dossier sequence maintenance: a reference tally, the protection
' and deletion checks, and display names kept in two SQLite tables. Names of existing sequences
' are keyed by GUID text in DossierSequenceAnnotations, and names for missing sequence numbers are
' keyed by integer in DossierMissingSequenceAnnotations. The save methods create their table on
' demand, and a blank name deletes the entry instead of storing it. Delete and LoadMissingNames
' check for the table first and never create it, whereas LoadAll does create it.
Imports System.Data.SQLite
Imports System.Globalization

''' <summary>Aggregates every counted reference to a dossier sequence.</summary>
Public NotInheritable Class DossierSequenceReferenceSummary
    Public Property TreeNodeReferenceCount As Integer
    Public Property OperationReferenceCount As Integer

    ''' <summary>
    ''' Computed on each read from the two counts.
    ''' </summary>
    Public ReadOnly Property TotalReferenceCount As Integer
        Get
            Return TreeNodeReferenceCount + OperationReferenceCount
        End Get
    End Property
End Class

''' <summary>Applies immutable business rules to the sequence-maintenance dialog.</summary>
Public Module DossierSequenceMaintenancePolicy
    ''' <summary>
    ''' Only protection types 1 and 2 can be removed; 0 and every other value return False.
    ''' </summary>
    Public Function CanRemoveProtection(protectionTypeNx As Integer) As Boolean
        Return protectionTypeNx = 1 OrElse protectionTypeNx = 2
    End Function

    ''' <summary>
    ''' The checks run in this order and the first failure is returned, so only an unprotected,
    ''' unreferenced last sequence can be deleted. Example: sequence 5, protection 0, maximum 7 and
    ''' 2 references gives SequenceIsNotLast, because the reference check is only reached once the
    ''' sequence is the last one.
    ''' </summary>
    Public Function GetDeletionBlockReason(
        sequenceNumber As Integer,
        protectionTypeNx As Integer,
        maximumSequenceNumber As Integer,
        referenceCount As Integer) As DossierSequenceDeletionBlockReason

        If sequenceNumber < 0 Then Return DossierSequenceDeletionBlockReason.InvalidSequenceNumber
        If protectionTypeNx <> 0 Then Return DossierSequenceDeletionBlockReason.ProtectionMustBeN0
        If sequenceNumber <> maximumSequenceNumber Then Return DossierSequenceDeletionBlockReason.SequenceIsNotLast
        If referenceCount > 0 Then Return DossierSequenceDeletionBlockReason.SequenceHasReferences
        Return DossierSequenceDeletionBlockReason.None
    End Function
End Module

''' <summary>Persists optional human-readable names for canonical dossier sequences.</summary>
Public NotInheritable Class DossierSequenceAnnotationStore
    Private Sub New()
    End Sub

    Public Const TableName As String = "DossierSequenceAnnotations"

    ''' <summary>
    ''' SequenceNx holds a GUID as text. Save writes it in the hyphenated 'D' format and writes
    ''' UpdatedAt as a UTC round-trip timestamp.
    ''' </summary>
    Public Const CreateSchemaSql As String =
        "
CREATE TABLE IF NOT EXISTS DossierSequenceAnnotations (
    SequenceNx TEXT NOT NULL PRIMARY KEY,
    DisplayName TEXT NOT NULL DEFAULT '',
    UpdatedAt TEXT NOT NULL
);"

    Public Shared Sub EnsureSchema(connection As SQLiteConnection, Optional transaction As SQLiteTransaction = Nothing)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        Using command As New SQLiteCommand(CreateSchemaSql, connection, transaction)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Creates the table if it is absent, then reads every row. Rows whose SequenceNx does not
    ''' parse as a GUID are skipped. If two stored texts parse to the same GUID, the row read later
    ''' overwrites the earlier one.
    ''' </summary>
    Public Shared Function LoadAll(
        connection As SQLiteConnection,
        Optional transaction As SQLiteTransaction = Nothing) As Dictionary(Of Guid, String)

        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))

        EnsureSchema(connection, transaction)

        Dim result As New Dictionary(Of Guid, String)()

        Using command As New SQLiteCommand(
            "SELECT SequenceNx, DisplayName FROM DossierSequenceAnnotations;",
            connection,
            transaction)

            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim sequenceId As Guid
                    If Guid.TryParse(Convert.ToString(reader("SequenceNx"), CultureInfo.InvariantCulture), sequenceId) Then
                        result(sequenceId) =
                            Convert.ToString(reader("DisplayName"), CultureInfo.CurrentCulture)
                    End If
                End While
            End Using
        End Using

        Return result
    End Function

    Public Shared Sub Save(
        connection As SQLiteConnection,
        sequenceId As Guid,
        displayName As String,
        Optional transaction As SQLiteTransaction = Nothing)

        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If sequenceId = Guid.Empty Then Throw New ArgumentException("Sequence ID must not be empty.", NameOf(sequenceId))

        EnsureSchema(connection, transaction)

        Dim normalized = If(displayName, "").Trim()

        ' Blank or null names delete the annotation rather than store an empty string.
        If normalized = "" Then
            Delete(connection, sequenceId, transaction)
            Return
        End If

        ' INSERT OR REPLACE replaces the whole row for this id, so UpdatedAt is refreshed on each
        ' save.
        Using command As New SQLiteCommand(
            "INSERT OR REPLACE INTO DossierSequenceAnnotations " &
            "(SequenceNx, DisplayName, UpdatedAt) " &
            "VALUES (@SequenceNx, @DisplayName, @UpdatedAt);",
            connection,
            transaction)

            command.Parameters.AddWithValue("@SequenceNx", sequenceId.ToString("D"))
            command.Parameters.AddWithValue("@DisplayName", normalized)
            command.Parameters.AddWithValue(
                "@UpdatedAt",
                DateTime.UtcNow.ToString("O", CultureInfo.InvariantCulture))

            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Sub Delete(
        connection As SQLiteConnection,
        sequenceId As Guid,
        Optional transaction As SQLiteTransaction = Nothing)

        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))

        ' Without the table there is nothing to delete, and returning here avoids creating it.
        If Not TableExists(connection, TableName, transaction) Then Return

        ' LOWER on both sides lets the lowercase 'D' text of the GUID match a stored id that
        ' differs only in letter case.
        Using command As New SQLiteCommand(
            "DELETE FROM DossierSequenceAnnotations " &
            "WHERE LOWER(SequenceNx)=LOWER(@SequenceNx);",
            connection,
            transaction)

            command.Parameters.AddWithValue("@SequenceNx", sequenceId.ToString("D"))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs outside any transaction and returns an empty dictionary when the table has never been
    ''' created. A SequenceNum cannot repeat because it is the primary key.
    ''' </summary>
    Public Shared Function LoadMissingNames(connection As SQLiteConnection) As Dictionary(Of Integer, String)
        Dim result As New Dictionary(Of Integer, String)()
        If Not TableExists(connection, "DossierMissingSequenceAnnotations") Then Return result
        Using command As New SQLiteCommand("SELECT SequenceNum, DisplayName FROM DossierMissingSequenceAnnotations", connection)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    result(Convert.ToInt32(reader("SequenceNum"))) =
                        Convert.ToString(reader("DisplayName"))
                End While
            End Using
        End Using
        Return result
    End Function

    Public Shared Sub SaveMissingName(connection As SQLiteConnection,
                                       sequenceNumber As Integer,
                                       displayName As String)
        ' The 0 to 9999 range matches the table's CHECK constraint, so an out-of-range number
        ' fails before any SQL runs.
        If sequenceNumber < 0 OrElse sequenceNumber > 9999 Then _
            Throw New ArgumentOutOfRangeException(NameOf(sequenceNumber))

        ' Each call creates the table if it is needed, so the first save on a database works
        ' without prior setup.
        Using command As New SQLiteCommand(
            "CREATE TABLE IF NOT EXISTS DossierMissingSequenceAnnotations (
SequenceNum INTEGER NOT NULL PRIMARY KEY CHECK (SequenceNum BETWEEN 0 AND 9999),
DisplayName TEXT NOT NULL, UpdatedAt TEXT NOT NULL);", connection)
            command.ExecuteNonQuery()
        End Using
        Dim normalized = If(displayName, "").Trim()
        ' One command covers both cases: a blank name deletes the entry for that number, and any
        ' other name inserts or replaces the row with a fresh UTC timestamp.
        Using command As New SQLiteCommand(
            If(normalized = "",
               "DELETE FROM DossierMissingSequenceAnnotations WHERE SequenceNum=@Number",
               "INSERT OR REPLACE INTO DossierMissingSequenceAnnotations " &
               "(SequenceNum,DisplayName,UpdatedAt) VALUES (@Number,@Name,@UpdatedAt)"), connection)
            command.Parameters.AddWithValue("@Number", sequenceNumber)
            command.Parameters.AddWithValue("@Name", normalized)
            command.Parameters.AddWithValue("@UpdatedAt", DateTime.UtcNow.ToString("O", CultureInfo.InvariantCulture))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' ExecuteScalar returns Nothing when the query yields no row, so a non-Nothing result means a
    ''' table with exactly that name exists.
    ''' </summary>
    Friend Shared Function TableExists(connection As SQLiteConnection,
                                        tableName As String,
                                        Optional transaction As SQLiteTransaction = Nothing) As Boolean
        Using command As New SQLiteCommand(
            "SELECT 1 FROM sqlite_master " &
            "WHERE type='table' AND name=@TableName LIMIT 1;",
            connection, transaction)
            command.Parameters.AddWithValue("@TableName", tableName)
            Return command.ExecuteScalar() IsNot Nothing
        End Using
    End Function
End Class
