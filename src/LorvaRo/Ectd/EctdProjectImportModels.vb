' Plain data classes that carry an Ectd project import's request, its summary counts and its
' stored manifest, with no logic of their own; each string property starts as an empty string
' rather than Nothing.
Namespace Ectd
Public NotInheritable Class EctdProjectImportRequest
    Public Property SourcePath As String = String.Empty
    Public Property ProjectPath As String = String.Empty
    ''' <summary>
    ''' Defaults to True, so a request that never sets this flag has it switched on.
    ''' </summary>
    Public Property VerifyChecksums As Boolean = True
End Class

Public NotInheritable Class EctdProjectImportResult
    Public Property ProjectPath As String = String.Empty
    Public Property ProjectGuid As String = String.Empty
    Public Property ImportId As String = String.Empty
    Public Property SourceFileCount As Integer
    Public Property SourceTotalBytes As Long
    Public Property SequenceCount As Integer
    Public Property LeafCount As Integer
    Public Property CurrentLeafCount As Integer
    Public Property FindingCount As Integer
    Public Property Snapshot As EctdProjectSnapshot
End Class

Public NotInheritable Class EctdImportManifestDocument
    ''' <summary>
    ''' Starts at 1 on every newly constructed manifest unless a caller assigns another value.
    ''' </summary>
    Public Property SchemaVersion As Integer = 1
    Public Property ImportId As String = String.Empty
    Public Property ProjectGuid As String = String.Empty
    Public Property ImportedAtUtc As DateTimeOffset
    Public Property SourceOriginalPath As String = String.Empty
    Public Property SourceStoredRelativePath As String = String.Empty
    Public Property SourceLayout As String = String.Empty
    ''' <summary>
    ''' Starts as an empty list, so entries can be added to a new manifest without first creating
    ''' the list.
    ''' </summary>
    Public Property Files As List(Of EctdSourceFileManifestEntry) = New List(Of EctdSourceFileManifestEntry)()
End Class
End Namespace
