' Counts the new files, replacements and exclusions in the sequence records view for one sequence,
' and optionally for one country, and returns them as an immutable statistics object. Read
' normalizes the country code and ReadAllCountries passes none. Both delegate to ReadStatistics,
' which binds two parameters to one aggregate query and turns its row into the counts. An
' aggregate without GROUP BY yields one row, so Empty serves only as the fallback when no row
' comes back.
Imports System
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Globalization
''' <summary>
''' Immutable counts; negative inputs are stored as 0.
''' </summary>
Public NotInheritable Class DossierSequenceOperationStatistics
Private _NewFileCount As Integer
Private _ReplacementCount As Integer
Private _ExclusionCount As Integer
''' <summary>
''' Shared all-zero instance, returned when the query yields no row.
''' </summary>
Private Shared _Empty As New DossierSequenceOperationStatistics(0, 0, 0)
Public Sub New(ByVal newFileCount As Integer,
               ByVal replacementCount As Integer,
               ByVal exclusionCount As Integer)
' Clamping sets a floor of zero for each count, so a value of -3 is stored as 0, while 5 stays 5.
_NewFileCount = Math.Max(0, newFileCount)
_ReplacementCount = Math.Max(0, replacementCount)
_ExclusionCount = Math.Max(0, exclusionCount)
End Sub
Public ReadOnly Property NewFileCount As Integer
Get
Return _NewFileCount
End Get
End Property
Public ReadOnly Property ReplacementCount As Integer
Get
Return _ReplacementCount
End Get
End Property
Public ReadOnly Property ExclusionCount As Integer
Get
Return _ExclusionCount
End Get
End Property
Public Shared ReadOnly Property Empty As DossierSequenceOperationStatistics
Get
Return _Empty
End Get
End Property
End Class
Public NotInheritable Class DossierSequenceOperationStatisticsReader
''' <summary>
''' NewFileCount takes distinct NodeIds of inbound (isSeqIn=1) include records whose node is not
''' marked replace. The node must also have no uncancelled replace operation in the same sequence,
''' where NULL matches NULL and other values match case- and space-insensitively. The other two
''' counts take outbound (isSeqIn=0) replace or delete records by distinct operation id. A blank id
''' falls back to 'node:' plus the NodeId, so two blank-id deletes on node 7 count once. Operation
''' types are compared trimmed and lowercased.
''' </summary>
Private Const StatisticsSql As String = vbLf & _
    "SELECT" & vbLf & _
    "    COUNT(DISTINCT CASE" & vbLf & _
    "        WHEN sequenceRecord.isSeqIn=1" & vbLf & _
    "         AND LOWER(TRIM(COALESCE(sequenceRecord.OperationType,'')))='include'" & vbLf & _
    "         AND LOWER(TRIM(COALESCE(node.FileOperationType,'')))<>'replace'" & vbLf & _
    "         AND NOT EXISTS (" & vbLf & _
    "             SELECT 1" & vbLf & _
    "             FROM DossierFileOperations replacementOperation" & vbLf & _
    "             WHERE replacementOperation.OperationType='replace'" & vbLf & _
    "               AND replacementOperation.NodeId=sequenceRecord.NodeId" & vbLf & _
    "               AND replacementOperation.CancelledAt IS NULL" & vbLf & _
    "               AND (" & vbLf & _
    "                   (replacementOperation.SequenceNx IS NULL AND sequenceRecord.SequenceNx IS NULL)" & vbLf & _
    "                   OR LOWER(TRIM(replacementOperation.SequenceNx))=LOWER(TRIM(sequenceRecord.SequenceNx))" & vbLf & _
    "               )" & vbLf & _
    "         )" & vbLf & _
    "        THEN sequenceRecord.NodeId" & vbLf & _
    "    END) AS NewFileCount," & vbLf & _
    "    COUNT(DISTINCT CASE" & vbLf & _
    "        WHEN sequenceRecord.isSeqIn=0" & vbLf & _
    "         AND LOWER(TRIM(COALESCE(sequenceRecord.OperationType,'')))='replace'" & vbLf & _
    "        THEN COALESCE(NULLIF(TRIM(sequenceRecord.OperationId),''), 'node:' || sequenceRecord.NodeId)" & vbLf & _
    "    END) AS ReplacementCount," & vbLf & _
    "    COUNT(DISTINCT CASE" & vbLf & _
    "        WHEN sequenceRecord.isSeqIn=0" & vbLf & _
    "         AND LOWER(TRIM(COALESCE(sequenceRecord.OperationType,'')))='delete'" & vbLf & _
    "        THEN COALESCE(NULLIF(TRIM(sequenceRecord.OperationId),''), 'node:' || sequenceRecord.NodeId)" & vbLf & _
    "    END) AS ExclusionCount" & vbLf & _
    "FROM v_AllFilesSequenceRecords sequenceRecord" & vbLf & _
    "LEFT JOIN TreeNodeData node ON node.NodeId=sequenceRecord.NodeId" & vbLf & _
    "WHERE (" & vbLf & _
    "        (@SequenceNx IS NULL AND (sequenceRecord.SequenceNx IS NULL OR TRIM(sequenceRecord.SequenceNx)=''))" & vbLf & _
    "        OR LOWER(TRIM(sequenceRecord.SequenceNx))=LOWER(@SequenceNx)" & vbLf & _
    "      )" & vbLf & _
    "  AND (@CountryCode IS NULL OR UPPER(COALESCE(NULLIF(TRIM(sequenceRecord.CountryCode2),''),'RC'))=@CountryCode);"
''' <summary>
''' Has only shared members, so it is never instantiated.
''' </summary>
Private Sub New()
End Sub
Public Shared Function Read(ByVal connection As SQLiteConnection,
                            ByVal sequenceNx As Guid?,
                            ByVal countryCode As String) As DossierSequenceOperationStatistics
If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
' Trimmed and uppercased to match the UPPER comparison in the SQL. Blank input becomes "RC", which
' selects the records that have no country.
Dim normalizedCountryCode As String =
    If(countryCode, String.Empty).Trim().ToUpperInvariant()
        If normalizedCountryCode = String.Empty Then normalizedCountryCode = "RC"

Return ReadStatistics(connection, sequenceNx, normalizedCountryCode)
End Function

Public Shared Function ReadAllCountries(ByVal connection As SQLiteConnection,
                                        ByVal sequenceNx As Guid?) As DossierSequenceOperationStatistics
If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
' Nothing binds NULL, which switches the country filter off.
Return ReadStatistics(connection, sequenceNx, Nothing)
End Function

Private Shared Function ReadStatistics(ByVal connection As SQLiteConnection,
                                       ByVal sequenceNx As Guid?,
                                       ByVal countryCode As String) As DossierSequenceOperationStatistics
' A Guid is bound as its hyphenated "D" string and compared lowercased against the trimmed,
' lowercased column. Stored GUIDs in either case therefore match, but braced or unhyphenated forms
' do not. A NULL parameter matches records whose sequence is NULL or blank.
Using command As New SQLiteCommand(StatisticsSql, connection)
' Nothing binds NULL, which selects records without a sequence.
command.Parameters.AddWithValue("@SequenceNx",
    If(sequenceNx.HasValue, CType(sequenceNx.Value.ToString("D"), Object), DBNull.Value))
' The column side is uppercased and blank countries become 'RC', but the parameter is compared as
' given. An unnormalized value such as "de" would therefore match nothing, which is why Read
' uppercases first.
command.Parameters.AddWithValue("@CountryCode",
    If(countryCode Is Nothing, CType(DBNull.Value, Object), countryCode))
Using reader As SQLiteDataReader = command.ExecuteReader()
' Reached only if the reader produces no row; returning the shared instance avoids allocating an
' all-zero object.
If Not reader.Read() Then Return DossierSequenceOperationStatistics.Empty
' SQLite returns COUNT as a 64-bit integer, so Convert.ToInt32 narrows it and would throw
' OverflowException above Int32.MaxValue. The constructor clamps values below zero.
Return New DossierSequenceOperationStatistics(
Convert.ToInt32(reader("NewFileCount"), CultureInfo.InvariantCulture),
Convert.ToInt32(reader("ReplacementCount"), CultureInfo.InvariantCulture),
Convert.ToInt32(reader("ExclusionCount"), CultureInfo.InvariantCulture))
End Using
End Using
End Function
End Class
