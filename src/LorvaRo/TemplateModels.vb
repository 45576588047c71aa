''' <summary>
''' Plain data models for document templates and for the validation, preview and import of template
''' packages. DocumentTemplateDefinition holds one template's metadata, and Clone builds a new
''' instance copying all thirteen properties. TemplatePackageManifest wraps a list of definitions,
''' with the schema version defaulting to 2.
''' </summary>
Public Class DocumentTemplateDefinition
	Public Property TemplateId As Guid
	Public Property Name As String = String.Empty
	Public Property Description As String = String.Empty
	Public Property DocCodes As String = "00000"
	Public Property FilePath As String = String.Empty
	Public Property Scope As DocumentTemplateScope = DocumentTemplateScope.Personal
	Public Property Status As DocumentTemplateStatus = DocumentTemplateStatus.Draft
	Public Property Version As Integer = 1
	Public Property Author As String = String.Empty
	''' <summary>
	''' This defaults to the UTC time of construction, so a fresh definition reads as just modified
	''' until this is set.
	''' </summary>
	Public Property ModifiedUtc As DateTime = DateTime.UtcNow
	Public Property Sha256 As String = String.Empty
	Public Property IsFavorite As Boolean
	Public Property LastUsedUtc As DateTime?

	''' <summary>
	''' Reference-typed values such as strings are shared with the source rather than copied.
	''' </summary>
	Public Function Clone() As DocumentTemplateDefinition
		Return New DocumentTemplateDefinition With {
			.TemplateId = TemplateId,
			.Name = Name,
			.Description = Description,
			.DocCodes = DocCodes,
			.FilePath = FilePath,
			.Scope = Scope,
			.Status = Status,
			.Version = Version,
			.Author = Author,
			.ModifiedUtc = ModifiedUtc,
			.Sha256 = Sha256,
			.IsFavorite = IsFavorite,
			.LastUsedUtc = LastUsedUtc
		}
	End Function
End Class

Public Class TemplateValidationResult
	''' <summary>
	''' These lists are read-only properties, so callers add to them but cannot replace them.
	''' </summary>
	Public ReadOnly Property Errors As New List(Of String)
	Public ReadOnly Property Warnings As New List(Of String)
	Public ReadOnly Property Placeholders As New List(Of String)

	''' <summary>
	''' Only errors decide validity, so a result with warnings alone still counts as valid.
	''' </summary>
	Public ReadOnly Property IsValid As Boolean
		Get
			Return Errors.Count = 0
		End Get
	End Property
End Class

Public Class TemplatePackagePreview
	Public Property IsLegacy As Boolean
	Public ReadOnly Property Templates As New List(Of DocumentTemplateDefinition)
	Public ReadOnly Property MissingPackageFiles As New List(Of String)
End Class

Public Class TemplatePackageImportResult
	Public ReadOnly Property Imported As New List(Of DocumentTemplateDefinition)
	Public ReadOnly Property Skipped As New List(Of DocumentTemplateDefinition)
	Public ReadOnly Property ReplacedTemplateIds As New List(Of Guid)
End Class

Friend Class TemplatePackageManifest
	Public Property SchemaVersion As Integer = 2
	''' <summary>
	''' This is stamped when the manifest object is constructed, not when it is written.
	''' </summary>
	Public Property ExportedUtc As DateTime = DateTime.UtcNow
	Public Property Templates As New List(Of DocumentTemplateDefinition)
End Class
