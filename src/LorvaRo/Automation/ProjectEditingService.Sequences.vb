' Creates sequences, changes their status and supplies the sequence lookups the file and import
' changes use. CreateSequence and SetSequenceStatus take the country from the change, else the
' batch's referent country. Each locates the sequence with FindSequence and writes a
' ProjectSequenceSaveRecord through ProjectSequencePersistenceService.UpsertAll.
' ResolveEditableSequence gives file changes either no sequence or an N0 one. Small validators
' turn request fields into numbers and dates, or throw ProjectChangeException with a code. A
' status is the protect type 0 to 5, shown as N followed by the digit.
Imports System.Globalization

Namespace Automation

    Partial Friend NotInheritable Class ProjectEditingService

        ''' <summary>
        ''' Protect types by status name: N0 draft, N1 protected, N2 submitted, N3 validated, N4
        ''' rejected, N5 approved.
        ''' </summary>
        Private Shared ReadOnly SequenceStatusNames As String() = {"draft", "protected", "submitted", "validated", "rejected", "approved"}

        ''' <summary>
        ''' Creation refuses a second sequence with the same number and effective country, and
        ''' always starts it as N0.
        ''' </summary>
        Private Shared Function CreateSequence(batch As EditBatch, change As ProjectChange) As ProjectChangeItem
            Dim sequenceNumber = RequireSequenceNumber(change)
            Dim country = NormalizeCountry(change.CountryCode)
            If country = String.Empty Then country = batch.ReferentCountry
            ' When neither the change nor the batch supplies a country, nothing is created.
            If country = String.Empty Then Throw New ProjectChangeException("INVALID_ARGUMENT", "countryCode is required.")
            If FindSequence(batch, sequenceNumber, country) IsNot Nothing Then
                Throw New ProjectChangeException("SEQUENCE_EXISTS", "The sequence already exists for this country.", FormatSequence(sequenceNumber, country))
            End If

            Dim record As New ProjectSequenceSaveRecord With {
                .SequenceNx = Guid.NewGuid(),
                .SequenceNum = sequenceNumber,
                .SequenceCountryCode = country,
                .SequenceProtectTypeNx = 0,
                .SequenceDescr = If(change.Reason, String.Empty).Trim(),
                .SeqApplTypeNx = RequireApplicationType(change.ApplicationType, DossierApplicationTypeCatalog.NewRegistrationApplicationTypeNx),
                .SeqApplDate = ParseDate(change.SubmissionDate, "submissionDate")
            }
            ProjectSequencePersistenceService.UpsertAll(batch.Connection, {record})
            Dim item = NewItem(change)
            item.SequenceNumber = sequenceNumber
            item.CountryCode = country
            item.SequenceStatus = "N0"
            Return item
        End Function

        ''' <summary>
        ''' Records a user-specified status. N4 and N5 are final and N3 is never downgraded; dates
        ''' and the application type that are not given keep their stored values.
        ''' </summary>
        Private Shared Function SetSequenceStatus(batch As EditBatch, change As ProjectChange) As ProjectChangeItem
            Dim sequenceNumber = RequireSequenceNumber(change)
            Dim country = NormalizeCountry(change.CountryCode)
            If country = String.Empty Then country = batch.ReferentCountry
            Dim record = FindSequence(batch, sequenceNumber, country)
            If record Is Nothing Then Throw New ProjectChangeException("SEQUENCE_NOT_FOUND", "The sequence was not found.", FormatSequence(sequenceNumber, country))
            ' The stored status is read before the update, so it can both gate the change and be
            ' reported as the previous status.
            Dim target = ParseSequenceStatus(change.SequenceStatus)
            Dim current = record.SequenceProtectTypeNx

            ' A final status accepts only itself, so N5 to N5 may still update dates and the
            ' description, but N5 to N3 fails.
            If (current = 4 OrElse current = 5) AndAlso target <> current Then
                Throw New ProjectChangeException("SEQUENCE_STATUS_FINAL", "N4 and N5 sequences cannot be changed.", FormatSequence(sequenceNumber, country))
            End If
            ' Leaving N3 is allowed only upward, so N3 to N4 passes and N3 to N2 fails. Statuses
            ' below N3 may move freely, so N2 may return to N0.
            If current = 3 AndAlso target < 3 Then
                Throw New ProjectChangeException("SEQUENCE_STATUS_DOWNGRADE", "An N3 sequence cannot be downgraded.", FormatSequence(sequenceNumber, country))
            End If

            record.SequenceProtectTypeNx = target
            ' The approval flag follows the status: true only for N5, false for every other
            ' target.
            record.SeqIsApproved = target = 5
            ' A change that does not give a date keeps the stored one. Empty text is not Nothing,
            ' though: it reaches ParseDate, which returns Nothing and clears the stored date.
            If change.SubmissionDate IsNot Nothing Then record.SeqApplDate = ParseDate(change.SubmissionDate, "submissionDate")
            If change.DecisionDate IsNot Nothing Then record.SeqNumResDate = ParseDate(change.DecisionDate, "decisionDate")
            ' The application type is replaced only when one is given; a value outside 0 to 6 is
            ' rejected.
            If change.ApplicationType.HasValue Then record.SeqApplTypeNx = RequireApplicationType(change.ApplicationType, record.SeqApplTypeNx)
            ' A blank reason keeps the stored description.
            If Not String.IsNullOrWhiteSpace(change.Reason) Then record.SequenceDescr = change.Reason.Trim()
            ProjectSequencePersistenceService.UpsertAll(batch.Connection, {record})

            Dim item = NewItem(change)
            item.SequenceNumber = sequenceNumber
            item.CountryCode = record.SequenceCountryCode
            item.PreviousSequenceStatus = "N" & current.ToString(CultureInfo.InvariantCulture)
            item.SequenceStatus = "N" & target.ToString(CultureInfo.InvariantCulture)
            Return item
        End Function

        ''' <summary>
        ''' The sequence with this sequenceNumber whose effective country (RC being the referent) matches.
        ''' </summary>
        Private Shared Function FindSequence(batch As EditBatch, sequenceNumber As Integer, country As String) As ProjectSequenceSaveRecord
            ' Every row with the number is read, and the country is compared in code by effective
            ' country, ignoring case. Rows whose SequenceNx is not a Guid are skipped, and the
            ' first remaining match is returned.
            Using command = batch.NewCommand("SELECT SequenceNx, SequenceNum, SequenceCountryCode, SequenceProtectTypeNx, SequenceDescr, SeqNumResDate, SeqIsApproved, SeqApplTypeNx, SeqApplDate FROM Sequences WHERE SequenceNum=@Number;", "@Number", sequenceNumber)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        If Not String.Equals(EffectiveCountry(batch, Text(reader("SequenceCountryCode"))), EffectiveCountry(batch, country), StringComparison.OrdinalIgnoreCase) Then Continue While
                        Dim sequenceId As Guid
                        If Not Guid.TryParse(Text(reader("SequenceNx")), sequenceId) Then Continue While
                        Return New ProjectSequenceSaveRecord With {
                            .SequenceNx = sequenceId,
                            .SequenceNum = sequenceNumber,
                            .SequenceCountryCode = Text(reader("SequenceCountryCode")),
                            .SequenceProtectTypeNx = If(Number(reader("SequenceProtectTypeNx")), 0),
                            .SequenceDescr = Text(reader("SequenceDescr")),
                            .SeqNumResDate = StoredDate(reader("SeqNumResDate")),
                            .SeqIsApproved = Text(reader("SeqIsApproved")) = "1" OrElse String.Equals(Text(reader("SeqIsApproved")), "true", StringComparison.OrdinalIgnoreCase),
                            .SeqApplTypeNx = If(Number(reader("SeqApplTypeNx")), 0),
                            .SeqApplDate = StoredDate(reader("SeqApplDate"))
                        }
                    End While
                End Using
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' The sequence a file change is bound to: Nothing for the pending sequence (-1), else an
        ''' existing editable N0 sequence.
        ''' </summary>
        Private Shared Function ResolveEditableSequence(batch As EditBatch, change As ProjectChange, country As String) As ProjectSequenceSaveRecord
            ' A negative number means the pending sequence and yields Nothing. Past this point
            ' only the 9999 upper bound can fail in RequireSequenceNumber.
            If change.SequenceNumber < 0 Then Return Nothing
            Dim sequenceNumber = RequireSequenceNumber(change)
            Dim record = FindSequence(batch, sequenceNumber, country)
            If record Is Nothing Then Throw New ProjectChangeException("SEQUENCE_NOT_FOUND", "The sequence was not found.", FormatSequence(sequenceNumber, country))
            ' A file change may bind only to an N0 sequence; any other status is rejected.
            If record.SequenceProtectTypeNx <> 0 Then
                Throw New ProjectChangeException("SEQUENCE_PROTECTED", "Only an N0 sequence can be edited.", FormatSequence(sequenceNumber, country))
            End If
            Return record
        End Function

        Private Shared Function RequireSequenceNumber(change As ProjectChange) As Integer
            ' The 0 to 9999 range matches the four-digit padding of FormatSequence.
            If change.SequenceNumber < 0 OrElse change.SequenceNumber > 9999 Then
                Throw New ProjectChangeException("INVALID_SEQUENCE", "sequenceNumber must be between 0 and 9999.")
            End If
            Return change.SequenceNumber
        End Function

        Private Shared Function RequireApplicationType(value As Integer?, defaultValue As Integer) As Integer
            If Not value.HasValue Then Return defaultValue
            If value.Value < 0 OrElse value.Value > 6 Then Throw New ProjectChangeException("INVALID_ARGUMENT", "applicationType must be between 0 and 6.")
            Return value.Value
        End Function

        Private Shared Function ParseSequenceStatus(value As String) As Integer
            ' Input is trimmed and lower-cased, then tried as a name before the N-code form:
            ' "Approved" gives 5, " N3 " becomes "n3" and gives 3, and "n6" fails.
            Dim normalized = If(value, String.Empty).Trim().ToLowerInvariant()
            Dim index = Array.IndexOf(SequenceStatusNames, normalized)
            If index >= 0 Then Return index
            If normalized.Length = 2 AndAlso normalized(0) = "n"c AndAlso normalized(1) >= "0"c AndAlso normalized(1) <= "5"c Then
                ' Subtracting the code of '0' turns the digit character into its number.
                Return AscW(normalized(1)) - AscW("0"c)
            End If
            Throw New ProjectChangeException("INVALID_ARGUMENT", "sequenceStatus must be N0-N5 or draft, protected, submitted, validated, rejected or approved.", value)
        End Function

        ''' <summary>Empty text means an unknown date, which stays empty.</summary>
        Private Shared Function ParseDate(value As String, name As String) As Date?
            If String.IsNullOrWhiteSpace(value) Then Return Nothing
            Dim parsed As Date
            ' Only the exact yyyy-MM-dd form is accepted; the parameter name is put in the error
            ' so the caller knows which field failed.
            If Not Date.TryParseExact(value.Trim(), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
                Throw New ProjectChangeException("INVALID_ARGUMENT", name & " must use yyyy-MM-dd.", value)
            End If
            Return parsed
        End Function

        ''' <summary>
        ''' Stored dates may come back as Date or as text. Text is parsed with the invariant
        ''' culture, and unreadable text gives an unknown date instead of an error.
        ''' </summary>
        Private Shared Function StoredDate(value As Object) As Date?
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
            If TypeOf value Is Date Then Return CDate(value)
            Dim parsed As Date
            If Date.TryParse(Text(value), CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then Return parsed
            Return Nothing
        End Function

        Private Shared Function FormatSequence(sequenceNumber As Integer, country As String) As String
            ' The number is padded to four digits before the country, so 7 with "AB" gives "0007
            ' AB".
            Return sequenceNumber.ToString("D4", CultureInfo.InvariantCulture) & " " & country
        End Function

    End Class

End Namespace
