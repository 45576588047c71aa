' Stores, in SQLite, which sequence ids are included with each working change context. It also
' stores named profiles holding such selections, a single preferred context key and a single
' auto-activation profile. Public methods that query or write run EnsureSchema first and pass
' context keys through NormalizeWorkingContextKey, so GUID keys, "unassigned:" country keys and
' the "selection" key are stored in one canonical form. SaveIncludedSequenceIds and SaveProfile
' replace a set by deleting the old rows and inserting the new ones, inside either the caller's
' transaction or one they open and finish themselves. Keys that normalize to an empty string are
' rejected on save and give empty results on load.
Imports System.Data.SQLite

''' <summary>Persists the latest included-change multi-selection by working change context.</summary>
Public NotInheritable Class DossierParallelChangeContextStore
    ''' <summary>
    ''' Names of the six tables created by CreateSchemaSql. The SQL in this class spells these names
    ''' out literally rather than using the constants, so renaming a table means editing both the
    ''' constant and every statement that uses it.
    ''' </summary>
    Public Const TableName As String = "DossierParallelChangeContexts"
    Public Const DefinitionsTableName As String = "DossierParallelChangeContextDefinitions"
    Public Const SettingsTableName As String = "DossierParallelChangeContextSettings"
    Public Const ProfilesTableName As String = "DossierParallelChangeContextProfiles"
    Public Const ProfileSequencesTableName As String = "DossierParallelChangeContextProfileSequences"
    Public Const AutoActivationTableName As String = "DossierParallelChangeContextAutoActivation"
    ''' <summary>
    ''' Upper bound enforced by NormalizeProfileName on the trimmed name. A 120-character name with
    ''' surrounding spaces is accepted, while 121 non-space characters throw.
    ''' </summary>
    Public Const MaximumProfileNameLength As Integer = 120
    ''' <summary>
    ''' Marks keys of contexts without a working sequence. Input is matched ignoring case, but
    ''' NormalizeWorkingContextKey always rebuilds the key with this lowercase prefix and an
    ''' upper-cased country code.
    ''' </summary>
    Private Const UnassignedContextPrefix As String = "unassigned:"
    ''' <summary>
    ''' Reserved context key used by SaveSelection for profiles not bound to a working sequence.
    ''' NormalizeWorkingContextKey accepts it only as an exact, case-sensitive match, so "Selection"
    ''' or " selection" normalize to an empty key and are rejected.
    ''' </summary>
    Private Const SelectionContextKey As String = "selection"

    ''' <summary>
    ''' Every statement uses IF NOT EXISTS, so running the script on each call is harmless.
    ''' Composite primary keys forbid a sequence appearing twice in one context or profile. The
    ''' Settings and AutoActivation tables are held to a single row by CHECK (SettingsId=1), and
    ''' ContextName is unique ignoring case.
    ''' </summary>
    Public Const CreateSchemaSql As String = "
CREATE TABLE IF NOT EXISTS DossierParallelChangeContexts (
    WorkingSequenceNx TEXT NOT NULL,
    IncludedSequenceNx TEXT NOT NULL,
    CreatedAt TEXT NOT NULL,
    UpdatedAt TEXT NOT NULL,
    PRIMARY KEY (WorkingSequenceNx, IncludedSequenceNx)
);
CREATE INDEX IF NOT EXISTS ix_DossierParallelChangeContexts_IncludedSequence
ON DossierParallelChangeContexts (IncludedSequenceNx, WorkingSequenceNx);
CREATE TABLE IF NOT EXISTS DossierParallelChangeContextDefinitions (
    WorkingContextKey TEXT NOT NULL PRIMARY KEY,
    CreatedAt TEXT NOT NULL,
    UpdatedAt TEXT NOT NULL
);
CREATE TABLE IF NOT EXISTS DossierParallelChangeContextSettings (
    SettingsId INTEGER NOT NULL PRIMARY KEY CHECK (SettingsId=1),
    PreferredWorkingContextKey TEXT NOT NULL,
    UpdatedAt TEXT NOT NULL
);
CREATE TABLE IF NOT EXISTS DossierParallelChangeContextProfiles (
    ProfileId TEXT NOT NULL PRIMARY KEY,
    ContextName TEXT NOT NULL COLLATE NOCASE UNIQUE,
    WorkingContextKey TEXT NOT NULL,
    CreatedAt TEXT NOT NULL,
    UpdatedAt TEXT NOT NULL
);
CREATE TABLE IF NOT EXISTS DossierParallelChangeContextProfileSequences (
    ProfileId TEXT NOT NULL,
    IncludedSequenceNx TEXT NOT NULL,
    PRIMARY KEY (ProfileId, IncludedSequenceNx)
);
CREATE INDEX IF NOT EXISTS ix_DossierParallelChangeContextProfileSequences_Included
ON DossierParallelChangeContextProfileSequences (IncludedSequenceNx, ProfileId);
CREATE TABLE IF NOT EXISTS DossierParallelChangeContextAutoActivation (
    SettingsId INTEGER NOT NULL PRIMARY KEY CHECK (SettingsId=1),
    ProfileId TEXT NOT NULL,
    UpdatedAt TEXT NOT NULL
);
"

    ''' <summary>
    ''' Private constructor: the class only holds shared members and cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs the whole schema script as one command text. The optional transaction lets callers
    ''' create tables inside the same transaction as their later writes.
    ''' </summary>
    Public Shared Sub EnsureSchema(connection As SQLiteConnection, Optional transaction As SQLiteTransaction = Nothing)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        Using cmd As New SQLiteCommand(CreateSchemaSql, connection, transaction)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Convenience overload that turns a GUID into its canonical key. Guid.Empty becomes an empty
    ''' key, so it returns an empty set without touching the database.
    ''' </summary>
    Public Shared Function LoadIncludedSequenceIds(connection As SQLiteConnection,
                                                   workingSequenceId As Guid,
                                                   Optional transaction As SQLiteTransaction = Nothing) As HashSet(Of Guid)
        Return LoadIncludedSequenceIds(connection, GetWorkingContextKey(workingSequenceId), transaction)
    End Function

    ''' <summary>
    ''' Returns the distinct included ids stored for one context key. An unknown or unrecognized key
    ''' gives an empty set rather than an error, and stored values that do not parse as GUIDs are
    ''' skipped.
    ''' </summary>
    Public Shared Function LoadIncludedSequenceIds(connection As SQLiteConnection,
                                                   workingContextKey As String,
                                                   Optional transaction As SQLiteTransaction = Nothing) As HashSet(Of Guid)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        Dim result As New HashSet(Of Guid)()
        Dim normalizedKey = NormalizeWorkingContextKey(workingContextKey)
        ' Returns before EnsureSchema, so an empty key never creates tables.
        If normalizedKey = "" Then Return result

        EnsureSchema(connection, transaction)
        Using cmd As New SQLiteCommand("
SELECT IncludedSequenceNx
FROM DossierParallelChangeContexts
WHERE WorkingSequenceNx=@WorkingSequenceNx
ORDER BY IncludedSequenceNx;", connection, transaction)
            cmd.Parameters.AddWithValue("@WorkingSequenceNx", normalizedKey)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    Dim includedId As Guid
                    If Guid.TryParse(Convert.ToString(reader(0), Globalization.CultureInfo.InvariantCulture), includedId) Then
                        result.Add(includedId)
                    End If
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Reports whether a context has ever been saved. The Definitions table is checked as well as
    ''' the composition rows because a context saved with nothing to include (for example an
    ''' unassigned key, Guid.Empty as working id and an empty list) leaves only a definition row.
    ''' EXISTS yields 1 or 0, which is turned into a Boolean.
    ''' </summary>
    Public Shared Function HasSavedComposition(connection As SQLiteConnection,
                                               workingContextKey As String,
                                               Optional transaction As SQLiteTransaction = Nothing) As Boolean
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        Dim normalizedKey = NormalizeWorkingContextKey(workingContextKey)
        If normalizedKey = "" Then Return False

        EnsureSchema(connection, transaction)
        Using cmd As New SQLiteCommand("
SELECT EXISTS (
    SELECT 1 FROM DossierParallelChangeContextDefinitions WHERE WorkingContextKey=@WorkingContextKey
    UNION ALL
    SELECT 1 FROM DossierParallelChangeContexts WHERE WorkingSequenceNx=@WorkingContextKey
);", connection, transaction)
            cmd.Parameters.AddWithValue("@WorkingContextKey", normalizedKey)
            Return Convert.ToInt32(cmd.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) <> 0
        End Using
    End Function

    ''' <summary>
    ''' GUID-keyed overload. Passing Guid.Empty produces an empty key, which the main overload
    ''' rejects with ArgumentException.
    ''' </summary>
    Public Shared Sub SaveIncludedSequenceIds(connection As SQLiteConnection,
                                              workingSequenceId As Guid,
                                              includedSequenceIds As IEnumerable(Of Guid),
                                              Optional transaction As SQLiteTransaction = Nothing)
        SaveIncludedSequenceIds(connection, GetWorkingContextKey(workingSequenceId), workingSequenceId, includedSequenceIds, transaction)
    End Sub

    ''' <summary>
    ''' Replaces the stored composition of one context with the given ids. Old rows are deleted, the
    ''' definition row is inserted or has its UpdatedAt refreshed, and then one row per distinct id
    ''' is inserted. All of this happens in one transaction, so a failure leaves the previous
    ''' composition intact when this method owns the transaction.
    ''' </summary>
    Public Shared Sub SaveIncludedSequenceIds(connection As SQLiteConnection,
                                              workingContextKey As String,
                                              workingSequenceId As Guid,
                                              includedSequenceIds As IEnumerable(Of Guid),
                                              Optional transaction As SQLiteTransaction = Nothing)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))

        Dim normalizedKey = NormalizeWorkingContextKey(workingContextKey)
        If normalizedKey = "" Then Throw New ArgumentException("Working context must have a persistent key.", NameOf(workingContextKey))

        EnsureSchema(connection, transaction)

        ' Null input is treated as empty, and the HashSet drops duplicates so the composite
        ' primary key is not violated.
        Dim distinctIds As New HashSet(Of Guid)(If(includedSequenceIds, Linq.Enumerable.Empty(Of Guid)()))
        ' Guid.Empty is never stored, while a non-empty working sequence id is always added.
        ' Example: the GUID overload with working id A and input {B, B, Empty} stores the rows (A,
        ' A) and (A, B).
        distinctIds.Remove(Guid.Empty)
        If workingSequenceId <> Guid.Empty Then distinctIds.Add(workingSequenceId)

        ' Only a transaction opened here is committed, rolled back and disposed here. A
        ' caller-supplied transaction is left for the caller to finish.
        Dim ownsTransaction = transaction Is Nothing
        Dim tx = If(transaction, connection.BeginTransaction())
        Try
            ' Deleting first makes the save a full replacement, so ids left out of the new set
            ' disappear.
            Using deleteCommand As New SQLiteCommand("DELETE FROM DossierParallelChangeContexts WHERE WorkingSequenceNx=@WorkingSequenceNx;", connection, tx)
                deleteCommand.Parameters.AddWithValue("@WorkingSequenceNx", normalizedKey)
                deleteCommand.ExecuteNonQuery()
            End Using

            ' The upsert keeps the original CreatedAt and only refreshes UpdatedAt. It records
            ' that the context exists even when no composition rows follow.
            Using definitionCommand As New SQLiteCommand("
INSERT INTO DossierParallelChangeContextDefinitions (WorkingContextKey, CreatedAt, UpdatedAt)
VALUES (@WorkingContextKey, datetime('now','localtime'), datetime('now','localtime'))
ON CONFLICT(WorkingContextKey) DO UPDATE SET UpdatedAt=datetime('now','localtime');", connection, tx)
                definitionCommand.Parameters.AddWithValue("@WorkingContextKey", normalizedKey)
                definitionCommand.ExecuteNonQuery()
            End Using

            Using insertCommand As New SQLiteCommand("
INSERT INTO DossierParallelChangeContexts (
    WorkingSequenceNx, IncludedSequenceNx, CreatedAt, UpdatedAt
) VALUES (
    @WorkingSequenceNx, @IncludedSequenceNx, datetime('now','localtime'), datetime('now','localtime')
);", connection, tx)
                ' The parameters are created once and only their values change for each row, so
                ' the same command object serves every insert.
                Dim normalizedKeyParameter = insertCommand.Parameters.Add("@WorkingSequenceNx", DbType.String)
                Dim includedIdParameter = insertCommand.Parameters.Add("@IncludedSequenceNx", DbType.String)
                normalizedKeyParameter.Value = normalizedKey

                ' Sorted insertion gives a deterministic order. Ids are written in the lowercase
                ' hyphenated "D" form that NormalizeWorkingContextKey also produces, so text
                ' comparisons in the queries match.
                For Each includedId In distinctIds.OrderBy(Function(value) value)
                    includedIdParameter.Value = includedId.ToString("D")
                    insertCommand.ExecuteNonQuery()
                Next
            End Using

            If ownsTransaction Then tx.Commit()
        Catch
            If ownsTransaction AndAlso tx IsNot Nothing Then tx.Rollback()
            ' Rethrows the original exception after the rollback, so callers still see the
            ' failure.
            Throw
        Finally
            If ownsTransaction AndAlso tx IsNot Nothing Then tx.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored preferred key, normalized again on the way out. A missing row or NULL
    ''' gives "", and so does a stored value that no longer normalizes.
    ''' </summary>
    Public Shared Function LoadPreferredWorkingContextKey(connection As SQLiteConnection,
                                                          Optional transaction As SQLiteTransaction = Nothing) As String
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        EnsureSchema(connection, transaction)
        Using command As New SQLiteCommand("SELECT PreferredWorkingContextKey FROM DossierParallelChangeContextSettings WHERE SettingsId=1 LIMIT 1;", connection, transaction)
            Dim value = command.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then Return ""
            Return NormalizeWorkingContextKey(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
        End Using
    End Function

    ''' <summary>
    ''' Upserts the single settings row (SettingsId 1), so at most one preferred key exists. An
    ''' empty or unrecognized key throws before the schema is touched.
    ''' </summary>
    Public Shared Sub SavePreferredWorkingContextKey(connection As SQLiteConnection,
                                                     workingContextKey As String,
                                                     Optional transaction As SQLiteTransaction = Nothing)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        Dim normalizedKey = NormalizeWorkingContextKey(workingContextKey)
        If normalizedKey = "" Then Throw New ArgumentException("Working context must have a persistent key.", NameOf(workingContextKey))
        EnsureSchema(connection, transaction)
        Using command As New SQLiteCommand("
INSERT INTO DossierParallelChangeContextSettings (
    SettingsId, PreferredWorkingContextKey, UpdatedAt
) VALUES (
    1, @PreferredWorkingContextKey, datetime('now','localtime')
)
ON CONFLICT(SettingsId) DO UPDATE SET
    PreferredWorkingContextKey=excluded.PreferredWorkingContextKey,
    UpdatedAt=datetime('now','localtime');", connection, transaction)
            command.Parameters.AddWithValue("@PreferredWorkingContextKey", normalizedKey)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' After the single row is deleted, LoadPreferredWorkingContextKey returns "". Deleting when no
    ''' row exists is not an error.
    ''' </summary>
    Public Shared Sub ClearPreferredWorkingContextKey(connection As SQLiteConnection,
                                                      Optional transaction As SQLiteTransaction = Nothing)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        EnsureSchema(connection, transaction)
        Using command As New SQLiteCommand("DELETE FROM DossierParallelChangeContextSettings WHERE SettingsId=1;", connection, transaction)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Lists all profiles ordered by name ignoring case, with ProfileId breaking ties. Rows whose
    ''' id does not parse, or whose stored key no longer normalizes, are left out, and names are
    ''' trimmed. Each profile's sequence ids are filled by a separate query after the reader is
    ''' closed, one query per profile.
    ''' </summary>
    Public Shared Function LoadProfiles(connection As SQLiteConnection,
                                       Optional transaction As SQLiteTransaction = Nothing) As List(Of DossierParallelChangeContextProfile)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        EnsureSchema(connection, transaction)

        Dim profiles As New List(Of DossierParallelChangeContextProfile)()
        Using command As New SQLiteCommand("
SELECT ProfileId, ContextName, WorkingContextKey
FROM DossierParallelChangeContextProfiles
ORDER BY ContextName COLLATE NOCASE, ProfileId;", connection, transaction)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim id As Guid
                    If Guid.TryParse(Convert.ToString(reader("ProfileId"), Globalization.CultureInfo.InvariantCulture), id) Then
                        Dim workingContextKey = NormalizeWorkingContextKey(Convert.ToString(reader("WorkingContextKey"), Globalization.CultureInfo.InvariantCulture))
                        If workingContextKey <> "" Then
                            profiles.Add(New DossierParallelChangeContextProfile With {
                                .ProfileId = id,
                                .ContextName = Convert.ToString(reader("ContextName"), Globalization.CultureInfo.CurrentCulture).Trim(),
                                .WorkingContextKey = workingContextKey})
                        End If
                    End If
                End While
            End Using
        End Using

        For Each profile In profiles
            profile.IncludedSequenceIds = LoadProfileSequenceIds(connection, profile.ProfileId, transaction)
        Next
        Return profiles
    End Function

    ''' <summary>
    ''' Finds one profile by loading the full list and filtering it, so the same skipping rules as
    ''' LoadProfiles apply. Guid.Empty or an unknown id returns Nothing.
    ''' </summary>
    Public Shared Function LoadProfile(connection As SQLiteConnection,
                                       profileId As Guid,
                                       Optional transaction As SQLiteTransaction = Nothing) As DossierParallelChangeContextProfile
        If profileId = Guid.Empty Then Return Nothing
        Return LoadProfiles(connection, transaction).FirstOrDefault(
            Function(profile) profile.ProfileId = profileId)
    End Function

    ''' <summary>
    ''' Saves a profile under the reserved "selection" key. Because that key is not a GUID, no
    ''' context id is added, and only the given ids are stored.
    ''' </summary>
    Public Shared Sub SaveSelection(connection As SQLiteConnection,
                                    profileId As Guid,
                                    name As String,
                                    includedSequenceIds As IEnumerable(Of Guid),
                                    Optional transaction As SQLiteTransaction = Nothing)
        SaveProfile(connection, profileId, name, SelectionContextKey, includedSequenceIds, transaction)
    End Sub

    ''' <summary>
    ''' Inserts or updates a profile and replaces its sequence set in one transaction. The upsert is
    ''' keyed on ProfileId only, so a different profile already using the same name (ignoring case)
    ''' makes the statement fail on the unique constraint. When this method owns the transaction,
    ''' everything is then rolled back.
    ''' </summary>
    Public Shared Sub SaveProfile(connection As SQLiteConnection,
                                  profileId As Guid,
                                  contextName As String,
                                  workingContextKey As String,
                                  includedSequenceIds As IEnumerable(Of Guid),
                                  Optional transaction As SQLiteTransaction = Nothing)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If profileId = Guid.Empty Then Throw New ArgumentException("A profile identifier is required.", NameOf(profileId))

        ' Name validation runs before the key check, so an empty or too-long name throws even when
        ' the key is also invalid.
        Dim normalizedName = NormalizeProfileName(contextName)
        Dim normalizedKey = NormalizeWorkingContextKey(workingContextKey)
        If normalizedKey = "" Then Throw New ArgumentException("Working context must have a persistent key.", NameOf(workingContextKey))
        EnsureSchema(connection, transaction)

        Dim distinctIds As New HashSet(Of Guid)(If(includedSequenceIds, Linq.Enumerable.Empty(Of Guid)()))
        distinctIds.Remove(Guid.Empty)
        Dim contextId As Guid
        ' A GUID context key is added to the set, as in SaveIncludedSequenceIds. "unassigned:" and
        ' "selection" keys add nothing.
        If Guid.TryParse(normalizedKey, contextId) Then distinctIds.Add(contextId)

        Dim ownsTransaction = transaction Is Nothing
        Dim tx = If(transaction, connection.BeginTransaction())
        Try
            Using command As New SQLiteCommand("
INSERT INTO DossierParallelChangeContextProfiles (
    ProfileId, ContextName, WorkingContextKey, CreatedAt, UpdatedAt
) VALUES (
    @ProfileId, @ContextName, @WorkingContextKey, datetime('now','localtime'), datetime('now','localtime')
)
ON CONFLICT(ProfileId) DO UPDATE SET
    ContextName=excluded.ContextName,
    WorkingContextKey=excluded.WorkingContextKey,
    UpdatedAt=datetime('now','localtime');", connection, tx)
                command.Parameters.AddWithValue("@ProfileId", profileId.ToString("D"))
                command.Parameters.AddWithValue("@ContextName", normalizedName)
                command.Parameters.AddWithValue("@WorkingContextKey", normalizedKey)
                command.ExecuteNonQuery()
            End Using

            ' Sequence rows are cleared and rewritten, so after the call the saved set matches the
            ' given ids exactly.
            Using deleteCommand As New SQLiteCommand("DELETE FROM DossierParallelChangeContextProfileSequences WHERE ProfileId=@ProfileId;", connection, tx)
                deleteCommand.Parameters.AddWithValue("@ProfileId", profileId.ToString("D"))
                deleteCommand.ExecuteNonQuery()
            End Using

            Using insertCommand As New SQLiteCommand("
INSERT INTO DossierParallelChangeContextProfileSequences (ProfileId, IncludedSequenceNx)
VALUES (@ProfileId, @IncludedSequenceNx);", connection, tx)
                insertCommand.Parameters.AddWithValue("@ProfileId", profileId.ToString("D"))
                Dim sequenceParameter = insertCommand.Parameters.Add("@IncludedSequenceNx", DbType.String)
                For Each sequenceId In distinctIds.OrderBy(Function(id) id)
                    sequenceParameter.Value = sequenceId.ToString("D")
                    insertCommand.ExecuteNonQuery()
                Next
            End Using

            If ownsTransaction Then tx.Commit()
        Catch
            If ownsTransaction AndAlso tx IsNot Nothing Then tx.Rollback()
            Throw
        Finally
            If ownsTransaction AndAlso tx IsNot Nothing Then tx.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Removes a profile and the rows pointing at it: first the auto-activation row if it names
    ''' this profile, then its sequence rows, then the profile itself. It uses the caller's
    ''' transaction when given and opens none of its own. Guid.Empty returns without touching the
    ''' database, and an unknown id deletes nothing.
    ''' </summary>
    Public Shared Sub DeleteProfile(connection As SQLiteConnection,
                                    profileId As Guid,
                                    Optional transaction As SQLiteTransaction = Nothing)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If profileId = Guid.Empty Then Return
        EnsureSchema(connection, transaction)
        Dim profileText = profileId.ToString("D")
        Using command As New SQLiteCommand("DELETE FROM DossierParallelChangeContextAutoActivation WHERE ProfileId=@ProfileId;", connection, transaction)
            command.Parameters.AddWithValue("@ProfileId", profileText)
            command.ExecuteNonQuery()
        End Using
        Using command As New SQLiteCommand("DELETE FROM DossierParallelChangeContextProfileSequences WHERE ProfileId=@ProfileId;", connection, transaction)
            command.Parameters.AddWithValue("@ProfileId", profileText)
            command.ExecuteNonQuery()
        End Using
        Using command As New SQLiteCommand("DELETE FROM DossierParallelChangeContextProfiles WHERE ProfileId=@ProfileId;", connection, transaction)
            command.Parameters.AddWithValue("@ProfileId", profileText)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reads the single auto-activation row. No row, NULL or an unparsable value all give
    ''' Guid.Empty, the same value SaveAutoActivationProfileId uses to clear the setting.
    ''' </summary>
    Public Shared Function LoadAutoActivationProfileId(connection As SQLiteConnection,
                                                       Optional transaction As SQLiteTransaction = Nothing) As Guid
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        EnsureSchema(connection, transaction)
        Using command As New SQLiteCommand("SELECT ProfileId FROM DossierParallelChangeContextAutoActivation WHERE SettingsId=1 LIMIT 1;", connection, transaction)
            Dim value = command.ExecuteScalar()
            Dim profileId As Guid
            If value IsNot Nothing AndAlso value IsNot DBNull.Value AndAlso
               Guid.TryParse(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture), profileId) Then
                Return profileId
            End If
        End Using
        Return Guid.Empty
    End Function

    ''' <summary>
    ''' Guid.Empty clears the setting. Any other id must match an existing profile, otherwise
    ''' InvalidOperationException is thrown before anything is written. The row is then upserted at
    ''' SettingsId 1, replacing any earlier choice.
    ''' </summary>
    Public Shared Sub SaveAutoActivationProfileId(connection As SQLiteConnection,
                                                  profileId As Guid,
                                                  Optional transaction As SQLiteTransaction = Nothing)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        EnsureSchema(connection, transaction)
        If profileId = Guid.Empty Then
            Using command As New SQLiteCommand("DELETE FROM DossierParallelChangeContextAutoActivation WHERE SettingsId=1;", connection, transaction)
                command.ExecuteNonQuery()
            End Using
            Return
        End If

        ' Compares the "D" text form of the id, which is how SaveProfile stores ProfileId.
        Using existsCommand As New SQLiteCommand("SELECT EXISTS (SELECT 1 FROM DossierParallelChangeContextProfiles WHERE ProfileId=@ProfileId);", connection, transaction)
            existsCommand.Parameters.AddWithValue("@ProfileId", profileId.ToString("D"))
            If Convert.ToInt32(existsCommand.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) = 0 Then
                Throw New InvalidOperationException("The auto-activation profile does not exist.")
            End If
        End Using

        Using command As New SQLiteCommand("
INSERT INTO DossierParallelChangeContextAutoActivation (SettingsId, ProfileId, UpdatedAt)
VALUES (1, @ProfileId, datetime('now','localtime'))
ON CONFLICT(SettingsId) DO UPDATE SET
    ProfileId=excluded.ProfileId,
    UpdatedAt=datetime('now','localtime');", connection, transaction)
            command.Parameters.AddWithValue("@ProfileId", profileId.ToString("D"))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reads one profile's sequence ids and skips ids that do not parse. It does not run
    ''' EnsureSchema because its caller, LoadProfiles, has already done so.
    ''' </summary>
    Private Shared Function LoadProfileSequenceIds(connection As SQLiteConnection,
                                                   profileId As Guid,
                                                   transaction As SQLiteTransaction) As HashSet(Of Guid)
        Dim result As New HashSet(Of Guid)()
        Using command As New SQLiteCommand("SELECT IncludedSequenceNx FROM DossierParallelChangeContextProfileSequences WHERE ProfileId=@ProfileId ORDER BY IncludedSequenceNx;", connection, transaction)
            command.Parameters.AddWithValue("@ProfileId", profileId.ToString("D"))
            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim id As Guid
                    If Guid.TryParse(Convert.ToString(reader(0), Globalization.CultureInfo.InvariantCulture), id) Then result.Add(id)
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Canonical key for a working sequence: the lowercase "D" form, or "" for Guid.Empty, so such
    ''' a context cannot be saved.
    ''' </summary>
    Public Shared Function GetWorkingContextKey(workingSequenceId As Guid) As String
        Return If(workingSequenceId = Guid.Empty, "", workingSequenceId.ToString("D"))
    End Function

    ''' <summary>
    ''' Builds an unassigned key. A null or blank code falls back to "RC", and the code is trimmed
    ''' and upper-cased; for example, " de " gives "unassigned:DE".
    ''' </summary>
    Public Shared Function GetUnassignedWorkingContextKey(countryCode As String) As String
        Return UnassignedContextPrefix & NormalizeCountryCode(countryCode).ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Extracts the country code from an unassigned key after normalization. Because normalization
    ''' fills in "RC" for a missing code, "unassigned:" yields True with "RC". Keys without the
    ''' prefix, including GUID keys and null, yield False and "".
    ''' </summary>
    Public Shared Function TryGetUnassignedWorkingCountryCode(workingContextKey As String,
                                                              ByRef countryCode As String) As Boolean
        Dim normalizedKey = NormalizeWorkingContextKey(workingContextKey)
        If Not normalizedKey.StartsWith(UnassignedContextPrefix, StringComparison.OrdinalIgnoreCase) Then
            countryCode = ""
            Return False
        End If

        countryCode = normalizedKey.Substring(UnassignedContextPrefix.Length)
        Return countryCode <> ""
    End Function

    ''' <summary>
    ''' Maps every accepted spelling of a key to one stored form. Exact "selection" stays as is, and
    ''' any GUID text Guid.TryParse accepts becomes the lowercase "D" form. An "unassigned:" key in
    ''' any case becomes the lowercase prefix plus the trimmed, upper-cased code; for example,
    ''' "UNASSIGNED: fr" becomes "unassigned:FR". Everything else, including null and blank, becomes
    ''' "", which save methods reject and load methods treat as nothing stored.
    ''' </summary>
    Private Shared Function NormalizeWorkingContextKey(value As String) As String
        If String.Equals(value, SelectionContextKey, StringComparison.Ordinal) Then Return SelectionContextKey
        If String.IsNullOrWhiteSpace(value) Then Return ""

        Dim normalized = value.Trim()
        Dim sequenceId As Guid
        If Guid.TryParse(normalized, sequenceId) Then
            Return sequenceId.ToString("D")
        End If

        If normalized.StartsWith(UnassignedContextPrefix, StringComparison.OrdinalIgnoreCase) Then
            Dim countryCode = NormalizeCountryCode(normalized.Substring(UnassignedContextPrefix.Length))
            Return UnassignedContextPrefix & countryCode.ToUpperInvariant()
        End If

        Return ""
    End Function

    Private Shared Function NormalizeCountryCode(value As String) As String
        Return If(String.IsNullOrWhiteSpace(value), "RC", value.Trim())
    End Function

    ''' <summary>
    ''' Trims the name, then rejects null, blank and over-long names with ArgumentException. The
    ''' trimmed value is what gets stored, so the case-insensitive uniqueness rule applies to the
    ''' trimmed name.
    ''' </summary>
    Private Shared Function NormalizeProfileName(value As String) As String
        Dim normalized = If(value, "").Trim()
        If normalized = "" Then Throw New ArgumentException("A profile name is required.", NameOf(value))
        If normalized.Length > MaximumProfileNameLength Then
            Throw New ArgumentException(
                "A profile name cannot exceed " & MaximumProfileNameLength.ToString(Globalization.CultureInfo.InvariantCulture) & " characters.",
                NameOf(value))
        End If
        Return normalized
    End Function
End Class
