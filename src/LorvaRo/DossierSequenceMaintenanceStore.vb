' Removes a sequence record from the SQLite database, but only when the maintenance policy allows
' it, and first counts the places that still refer to that sequence. TryDeleteLastEmptyN0 opens
' its own transaction and loads the sequence's number and protection type. It then reads the
' highest sequence number, gathers reference counts through GetReferenceSummary and asks
' DossierSequenceMaintenancePolicy for a block reason. Only when no block is returned does it
' clear the annotation and parallel-change rows and then the Sequences row, committing all of it
' together. Each query compares identifiers as lower-cased "D"-format text, so stored values match
' whatever their letter case. Optional tables are probed with TableExists before use, so a
' database that lacks them still works.
Imports System
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Globalization

Public NotInheritable Class DossierSequenceMaintenanceStore

    ''' <summary>
    ''' The private constructor means the class offers only shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Counts tree nodes that name the sequence in either sequence column, plus operations that
    ''' have not been cancelled. When a table is missing, it is not queried and its count is left as
    ''' the new summary sets it. Passing the caller's transaction lets the counts see changes
    ''' already made inside it.
    ''' </summary>
    Public Shared Function GetReferenceSummary(ByVal connection As SQLiteConnection,
                                                ByVal sequenceId As Guid,
                                                Optional ByVal transaction As SQLiteTransaction = Nothing) As DossierSequenceReferenceSummary
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        Dim summary As New DossierSequenceReferenceSummary
        If DossierSequenceAnnotationStore.TableExists(connection, "TreeNodeData", transaction) Then
            ' COALESCE turns a NULL column into empty text, so the comparison gives false rather
            ' than NULL. A node that matches on both columns is still counted only once.
            summary.TreeNodeReferenceCount = ExecuteReferenceCount(connection, "SELECT COUNT(*) FROM TreeNodeData WHERE LOWER(COALESCE(SequenceInGuid,''))=LOWER(@SequenceNx) OR LOWER(COALESCE(SequenceExGuid,''))=LOWER(@SequenceNx);", sequenceId, transaction)
        End If
        If DossierSequenceAnnotationStore.TableExists(connection, "DossierFileOperations", transaction) Then
            summary.OperationReferenceCount = ExecuteReferenceCount(connection, "SELECT COUNT(*) FROM DossierFileOperations WHERE LOWER(COALESCE(SequenceNx,''))=LOWER(@SequenceNx) AND CancelledAt IS NULL;", sequenceId, transaction)
        End If
        Return summary
    End Function

    ''' <summary>
    ''' Returns True only after the sequence and its auxiliary rows have been deleted and committed.
    ''' On False, blockReason says why, and references holds the counts gathered so far; these are
    ''' empty when the sequence was not found. Any exception rolls the transaction back and is
    ''' rethrown.
    ''' </summary>
    Public Shared Function TryDeleteLastEmptyN0(ByVal connection As SQLiteConnection,
                                                 ByVal sequenceId As Guid,
                                                 ByRef blockReason As DossierSequenceDeletionBlockReason,
                                                 ByRef references As DossierSequenceReferenceSummary) As Boolean
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        blockReason = DossierSequenceDeletionBlockReason.None
        references = New DossierSequenceReferenceSummary
        ' All reads and deletes run in one transaction, so a failure part-way through the deletes
        ' leaves the database as it was.
        Using transaction As SQLiteTransaction = connection.BeginTransaction()
            Try
                Dim sequenceNumber As Integer
                Dim protectionTypeNx As Integer
                If Not TryLoadSequenceState(connection, transaction, sequenceId, sequenceNumber, protectionTypeNx) Then
                    blockReason = DossierSequenceDeletionBlockReason.SequenceNotFound
                    transaction.Rollback()
                    Return False
                End If
                Dim maximumSequenceNumber As Integer = LoadMaximumSequenceNumber(connection, transaction)
                references = GetReferenceSummary(connection, sequenceId, transaction)
                ' The policy receives this sequence's number, its protection type, the highest
                ' number in the table and the total reference count. Any result other than None
                ' rolls back before anything is deleted.
                blockReason = DossierSequenceMaintenancePolicy.GetDeletionBlockReason(sequenceNumber, protectionTypeNx, maximumSequenceNumber, references.TotalReferenceCount)
                If blockReason <> DossierSequenceDeletionBlockReason.None Then
                    transaction.Rollback()
                    Return False
                End If
                ' Auxiliary rows are removed first, so nothing is left referring to the sequence
                ' once its own row is gone.
                DeleteAuxiliaryRows(connection, transaction, sequenceId)
                Using command As New SQLiteCommand("DELETE FROM Sequences WHERE LOWER(SequenceNx)=LOWER(@SequenceNx);", connection, transaction)
                    command.Parameters.AddWithValue("@SequenceNx", sequenceId.ToString("D"))
                    ' Anything other than exactly one affected row is treated as not found. The
                    ' rollback then also undoes the auxiliary deletes already made.
                    If command.ExecuteNonQuery() <> 1 Then
                        blockReason = DossierSequenceDeletionBlockReason.SequenceNotFound
                        transaction.Rollback()
                        Return False
                    End If
                End Using
                transaction.Commit()
                Return True
            Catch
                transaction.Rollback()
                Throw
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Reads the number and protection type from the first matching row and returns False when no
    ''' row matches. A NULL in either column makes Convert throw, and the caller's Catch turns that
    ''' into a rollback.
    ''' </summary>
    Private Shared Function TryLoadSequenceState(ByVal connection As SQLiteConnection,
                                                  ByVal transaction As SQLiteTransaction,
                                                  ByVal sequenceId As Guid,
                                                  ByRef sequenceNumber As Integer,
                                                  ByRef protectionTypeNx As Integer) As Boolean
        Using command As New SQLiteCommand("SELECT SequenceNum, SequenceProtectTypeNx FROM Sequences WHERE LOWER(SequenceNx)=LOWER(@SequenceNx) LIMIT 1;", connection, transaction)
            command.Parameters.AddWithValue("@SequenceNx", sequenceId.ToString("D"))
            Using reader As SQLiteDataReader = command.ExecuteReader()
                If Not reader.Read() Then Return False
                sequenceNumber = Convert.ToInt32(reader("SequenceNum"), CultureInfo.InvariantCulture)
                protectionTypeNx = Convert.ToInt32(reader("SequenceProtectTypeNx"), CultureInfo.InvariantCulture)
                Return True
            End Using
        End Using
    End Function

    Private Shared Function LoadMaximumSequenceNumber(ByVal connection As SQLiteConnection, ByVal transaction As SQLiteTransaction) As Integer
        ' An empty table yields -1, so "no sequences" can be told apart from a real number 0.
        Using command As New SQLiteCommand("SELECT COALESCE(MAX(SequenceNum), -1) FROM Sequences;", connection, transaction)
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    Private Shared Function ExecuteReferenceCount(ByVal connection As SQLiteConnection,
                                                   ByVal sql As String,
                                                   ByVal sequenceId As Guid,
                                                   ByVal transaction As SQLiteTransaction) As Integer
        Using command As New SQLiteCommand(sql, connection, transaction)
            ' Every reference query uses the same @SequenceNx parameter name, so this one helper
            ' serves all of them.
            command.Parameters.AddWithValue("@SequenceNx", sequenceId.ToString("D"))
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Clears rows in optional tables that refer to the sequence either as a sequence key or as a
    ''' working-context key. Annotations are always deleted, through
    ''' DossierSequenceAnnotationStore.Delete.
    ''' </summary>
    Private Shared Sub DeleteAuxiliaryRows(ByVal connection As SQLiteConnection,
                                            ByVal transaction As SQLiteTransaction,
                                            ByVal sequenceId As Guid)
        DossierSequenceAnnotationStore.Delete(connection, sequenceId, transaction)
        If DossierSequenceAnnotationStore.TableExists(connection, "DossierParallelChangeContexts", transaction) Then
            ExecuteDelete(connection, transaction, "DELETE FROM DossierParallelChangeContexts WHERE LOWER(WorkingSequenceNx)=LOWER(@SequenceNx) OR LOWER(IncludedSequenceNx)=LOWER(@SequenceNx);", sequenceId)
        End If
        If DossierSequenceAnnotationStore.TableExists(connection, "DossierParallelChangeContextDefinitions", transaction) Then
            ExecuteDelete(connection, transaction, "DELETE FROM DossierParallelChangeContextDefinitions WHERE LOWER(WorkingContextKey)=LOWER(@SequenceNx);", sequenceId)
        End If
        If DossierSequenceAnnotationStore.TableExists(connection, "DossierParallelChangeContextSettings", transaction) Then
            ' Only the settings row with SettingsId 1 is removed, and only when its preferred
            ' working context is this sequence.
            ExecuteDelete(connection, transaction, "DELETE FROM DossierParallelChangeContextSettings WHERE SettingsId=1 AND LOWER(PreferredWorkingContextKey)=LOWER(@SequenceNx);", sequenceId)
        End If
        If DossierSequenceAnnotationStore.TableExists(connection, "DossierParallelChangeContextProfiles", transaction) Then
            ' Auto-activation and profile-sequence rows are found through their profile's
            ' ProfileId, so they must be deleted before the profiles themselves. If the profiles
            ' went first, these subqueries would match nothing and the rows would stay behind.
            If DossierSequenceAnnotationStore.TableExists(connection, "DossierParallelChangeContextAutoActivation", transaction) Then
                ExecuteDelete(connection, transaction, "DELETE FROM DossierParallelChangeContextAutoActivation WHERE ProfileId IN (SELECT ProfileId FROM DossierParallelChangeContextProfiles WHERE LOWER(WorkingContextKey)=LOWER(@SequenceNx));", sequenceId)
            End If
            If DossierSequenceAnnotationStore.TableExists(connection, "DossierParallelChangeContextProfileSequences", transaction) Then
                ExecuteDelete(connection, transaction, "DELETE FROM DossierParallelChangeContextProfileSequences WHERE LOWER(IncludedSequenceNx)=LOWER(@SequenceNx) OR ProfileId IN (SELECT ProfileId FROM DossierParallelChangeContextProfiles WHERE LOWER(WorkingContextKey)=LOWER(@SequenceNx));", sequenceId)
            End If
            ExecuteDelete(connection, transaction, "DELETE FROM DossierParallelChangeContextProfiles WHERE LOWER(WorkingContextKey)=LOWER(@SequenceNx);", sequenceId)
        End If
    End Sub

    Private Shared Sub ExecuteDelete(ByVal connection As SQLiteConnection,
                                      ByVal transaction As SQLiteTransaction,
                                      ByVal sql As String,
                                      ByVal sequenceId As Guid)
        Using command As New SQLiteCommand(sql, connection, transaction)
            command.Parameters.AddWithValue("@SequenceNx", sequenceId.ToString("D"))
            command.ExecuteNonQuery()
        End Using
    End Sub

End Class
