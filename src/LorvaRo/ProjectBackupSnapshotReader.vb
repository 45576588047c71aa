' Builds a backup snapshot from an open project connection in two steps: first it reads every
' sequence row with a non-negative number into the snapshot's sequence list, then it copies the
' totals for new, replaced and excluded items across all countries. The class is a static entry
' point; the private constructor prevents instances.
Option Strict On
Option Explicit On

Imports System.Data.SQLite
Imports System.Globalization

''' <summary>
''' Читает рабочий снимок состояния последовательностей и статистики при создании резервной копии.
''' </summary>
Public NotInheritable Class ProjectBackupSnapshotReader
    Private Sub New()
    End Sub

    Public Shared Function Read(connection As SQLiteConnection) As ProjectBackupSnapshot
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        Dim snapshot = New ProjectBackupSnapshot()
        ' Rows are ordered by number and then country code, so the same database always yields the
        ' same list order. Rows with negative numbers are skipped.
        Using command = New SQLiteCommand("SELECT SequenceNum, SequenceProtectTypeNx, SequenceCountryCode FROM Sequences WHERE SequenceNum >= 0 ORDER BY SequenceNum, SequenceCountryCode;", connection)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    snapshot.Sequences.Add(New ProjectBackupSequenceState With {
                    .Number = Convert.ToInt32(reader("SequenceNum"), CultureInfo.InvariantCulture),
                    .ProtectionType = If(reader.IsDBNull(1), -1, Convert.ToInt32(reader("SequenceProtectTypeNx"), CultureInfo.InvariantCulture)),
                    .Country = Convert.ToString(reader("SequenceCountryCode"), CultureInfo.InvariantCulture)
                })
                End While
            End Using
        End Using

        ' Passing Nothing as the second argument asks for statistics across all countries. Only
        ' the three counters copied below are kept from the result.
        Dim statistics = DossierSequenceOperationStatisticsReader.ReadAllCountries(connection, Nothing)
        snapshot.NewCount = statistics.NewFileCount
        snapshot.ReplaceCount = statistics.ReplacementCount
        snapshot.DeleteCount = statistics.ExclusionCount
        Return snapshot
    End Function
End Class
