' Writes project sequence records into the Sequences table, inserting new ones and updating
' existing ones by their SequenceNx key. UpsertAll opens one transaction on the given connection
' and passes it to Upsert for every record, so either all records are stored or none are.
Imports System.Collections.Generic
Imports System.Data.SQLite

''' <summary>
''' Сохраняет последовательности проекта без знания интерфейса приложения.
''' </summary>
Friend NotInheritable Class ProjectSequencePersistenceService
    Private Sub New()
    End Sub

    Public Shared Sub UpsertAll(connection As SQLiteConnection, records As IEnumerable(Of ProjectSequenceSaveRecord))
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If records Is Nothing Then Throw New ArgumentNullException(NameOf(records))

        ' The whole collection shares one transaction; any exception, including a Nothing record
        ' found midway, rolls back rows already written for earlier records and is rethrown
        ' unchanged.
        Using transaction = connection.BeginTransaction()
            Try
                For Each record In records
                    If record Is Nothing Then Throw New ArgumentException("Коллекция последовательностей содержит пустую запись.", NameOf(records))
                    Upsert(connection, transaction, record)
                Next
                transaction.Commit()
            Catch
                transaction.Rollback()
                Throw
            End Try
        End Using
    End Sub

    Private Shared Sub Upsert(connection As SQLiteConnection, transaction As SQLiteTransaction, record As ProjectSequenceSaveRecord)
        Dim exists As Boolean
        ' Existence is checked by a count with the key in text form, the same form in which the
        ' key is bound for the write command below.
        Using checkCmd As New SQLiteCommand("SELECT COUNT(*) FROM Sequences WHERE SequenceNx = @nx", connection, transaction)
            checkCmd.Parameters.AddWithValue("@nx", record.SequenceNx.ToString())
            exists = Convert.ToInt32(checkCmd.ExecuteScalar()) > 0
        End Using

        Dim sql As String
        If exists Then
            sql = "UPDATE Sequences SET SequenceNum=@num, SequenceCountryCode=@country, SequenceProtectTypeNx=@type, SequenceDescr=@descr, SeqNumResDate=@resDate, SeqIsApproved=@isApproved, SeqApplTypeNx=@applType, SeqApplDate=@applDate WHERE SequenceNx=@nx"
        Else
            sql = "INSERT INTO Sequences (SequenceNx, SequenceNum, SequenceCountryCode, SequenceProtectTypeNx, SequenceDescr, SeqNumResDate, SeqIsApproved, SeqApplTypeNx, SeqApplDate) VALUES (@nx, @num, @country, @type, @descr, @resDate, @isApproved, @applType, @applDate)"
        End If

        Using cmd As New SQLiteCommand(sql, connection, transaction)
            cmd.Parameters.AddWithValue("@nx", record.SequenceNx.ToString())
            cmd.Parameters.AddWithValue("@num", record.SequenceNum)
            cmd.Parameters.AddWithValue("@country", record.SequenceCountryCode)
            cmd.Parameters.AddWithValue("@type", record.SequenceProtectTypeNx)
            cmd.Parameters.AddWithValue("@descr", record.SequenceDescr)
            ' A missing date is written as DBNull so the column becomes NULL; the value is boxed
            ' to Object so both branches of If share one type.
            cmd.Parameters.AddWithValue("@resDate", If(record.SeqNumResDate.HasValue, CType(record.SeqNumResDate.Value, Object), DBNull.Value))
            cmd.Parameters.AddWithValue("@isApproved", record.SeqIsApproved)
            cmd.Parameters.AddWithValue("@applType", record.SeqApplTypeNx)
            cmd.Parameters.AddWithValue("@applDate", If(record.SeqApplDate.HasValue, CType(record.SeqApplDate.Value, Object), DBNull.Value))

            ' A write that affects no row raises an error, which UpsertAll turns into a rollback
            ' of the whole batch.
            If cmd.ExecuteNonQuery() <= 0 Then
                Throw New InvalidOperationException($"Не удалось сохранить последовательность {record.SequenceNx}.")
            End If
        End Using
    End Sub
End Class
