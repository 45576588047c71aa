' Defines the data shapes for eCTD authoring: backbone role constants, a typed authoring
' exception, requests to create and update applications, regulatory activities and draft
' sequences, a leaf write request, and the records that describe applications, activities,
' imported lifecycle bindings and written artifacts. Each update request names its target by id
' and carries an ExpectedRevision, which pairs with the Revision property on the application and
' activity records. Every string property starts as an empty string rather than Nothing.
Namespace Ectd
''' <summary>
''' Holds only string constants for the backbone roles a leaf can be written under.
''' </summary>
Public NotInheritable Class EctdAuthoringBackboneRoles
    ' The root ICH index backbone leaf role.
    Public Const IchIndex As String = "ich-index"

    ' The regional administrative information (Module 1) backbone role.
    Public Const RegionalModule1 As String = "regional-module-1"

    ''' <summary>
    ''' The private constructor stops any instance from being created, so the class is used only for
    ''' its constants.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
''' <summary>
''' Deriving from InvalidOperationException means any handler for that type also catches authoring
''' failures, while ErrorCode, EntityId and CurrentRevision carry the details.
''' </summary>
Public NotInheritable Class EctdAuthoringException
    Inherits InvalidOperationException

    Public Sub New(errorCode As String,
                   message As String,
                   Optional entityId As String = Nothing,
                   Optional currentRevision As Long? = Nothing,
                   Optional innerException As Exception = Nothing)
        MyBase.New(message, innerException)
        ' Null error codes and entity ids become empty strings, so readers of these properties
        ' never get Nothing.
        _ErrorCode = If(errorCode, String.Empty)
        _EntityId = If(entityId, String.Empty)
        ' CurrentRevision is left nullable, so Nothing means no revision was given, which is
        ' different from revision 0.
        _CurrentRevision = currentRevision
    End Sub

    Public ReadOnly Property ErrorCode As String

    Public ReadOnly Property EntityId As String

    Public ReadOnly Property CurrentRevision As Long?
End Class

Public NotInheritable Class EctdAuthoringApplicationCreateRequest
    Public Property ApplicationCode As String = String.Empty
    Public Property Title As String = String.Empty
End Class

Public NotInheritable Class EctdAuthoringApplicationUpdateRequest
    Public Property ApplicationId As String = String.Empty
    ''' <summary>
    ''' ExpectedRevision has no initializer, so an unset request carries revision 0.
    ''' </summary>
    Public Property ExpectedRevision As Long
    Public Property ApplicationCode As String = String.Empty
    Public Property Title As String = String.Empty
End Class

Public NotInheritable Class EctdRegulatoryActivityCreateRequest
    Public Property ApplicationId As String = String.Empty
    Public Property ActivityCode As String = String.Empty
    Public Property Title As String = String.Empty
End Class

Public NotInheritable Class EctdRegulatoryActivityUpdateRequest
    Public Property ActivityId As String = String.Empty
    Public Property ExpectedRevision As Long
    Public Property ActivityCode As String = String.Empty
    Public Property Title As String = String.Empty
End Class

Public NotInheritable Class EctdDraftSequenceCreateRequest
    ''' <summary>
    ''' A draft sequence is created under an activity, named by ActivityId, rather than directly
    ''' under an application.
    ''' </summary>
    Public Property ActivityId As String = String.Empty
    Public Property SubmissionType As String = String.Empty
    Public Property SubmissionUnitType As String = String.Empty
    Public Property Description As String = String.Empty
End Class

Public NotInheritable Class EctdDraftSequenceUpdateRequest
    Public Property SequenceId As String = String.Empty
    Public Property ExpectedRevision As Long
    Public Property SubmissionType As String = String.Empty
    Public Property SubmissionUnitType As String = String.Empty
    Public Property Description As String = String.Empty
End Class

Public NotInheritable Class EctdAuthoringLeafTargetIdentity
    Public Property SourceXmlVirtualPath As String = String.Empty
    Public Property LeafId As String = String.Empty
End Class

Public NotInheritable Class EctdAuthoringDocumentReference
    ' A project-local document handle: relative path, SHA-256 and size.
    Public Property ProjectRelativePath As String = String.Empty
    Public Property Sha256 As String = String.Empty
    Public Property Size As Long
End Class

Public NotInheritable Class EctdDraftLeafWriteRequest
    Public Property LeafRecordId As String = String.Empty
    Public Property LeafId As String = String.Empty
    ''' <summary>
    ''' This default is the same string as EctdAuthoringBackboneRoles.IchIndex, but it is written as
    ''' a literal instead of pointing at the constant.
    ''' </summary>
    Public Property BackboneRole As String = "ich-index"
    Public Property SourceXmlVirtualPath As String = String.Empty
    Public Property SectionPath As String = String.Empty
    Public Property Title As String = String.Empty
    Public Property Operation As EctdLeafOperation = EctdLeafOperation.NewDocument
    ''' <summary>
    ''' Target and Document have no initializer, so they are Nothing unless the caller sets them.
    ''' </summary>
    Public Property Target As EctdAuthoringLeafTargetIdentity
    Public Property Document As EctdAuthoringDocumentReference
    ''' <summary>
    ''' Nullable, so a request with no expected leaf revision can be told apart from one that
    ''' expects revision 0.
    ''' </summary>
    Public Property ExpectedLeafRevision As Long?
End Class

''' <summary>
''' Has the same three fields as EctdAuthoringDocumentReference: relative path, SHA-256 and size.
''' </summary>
Public NotInheritable Class EctdArtifactReceipt
    Public Property ProjectRelativePath As String = String.Empty
    Public Property Sha256 As String = String.Empty
    Public Property Size As Long
End Class

Public NotInheritable Class EctdAuthoringApplication
    Public Property ApplicationId As String = String.Empty
    Public Property ApplicationCode As String = String.Empty
    Public Property Title As String = String.Empty
    Public Property Revision As Long
    Public Property CreatedAtUtc As DateTimeOffset
    Public Property UpdatedAtUtc As DateTimeOffset
End Class

''' <summary>
''' This is the only record class here that is not sealed, because EctdImportedLifecycleBinding
''' inherits it.
''' </summary>
Public Class EctdImportedLifecycleCandidate
    Public Property ImportId As String = String.Empty
    Public Property ImportedLastSequenceNumber As String = String.Empty
    Public Property ImportedApplicationIdentifier As String = String.Empty
    Public Property EvidenceSequenceNumber As String = String.Empty
    Public Property EvidenceSourceRelativePath As String = String.Empty
    Public Property EvidenceSha256 As String = String.Empty
End Class

''' <summary>
''' Holds all the candidate's import and evidence fields, plus the application it is bound to and
''' the time of binding.
''' </summary>
Public NotInheritable Class EctdImportedLifecycleBinding
    Inherits EctdImportedLifecycleCandidate

    Public Property ApplicationId As String = String.Empty
    Public Property BoundAtUtc As DateTimeOffset
End Class

''' <summary>
''' Each activity points to one application through ApplicationId, and its Revision pairs with
''' ExpectedRevision on EctdRegulatoryActivityUpdateRequest.
''' </summary>
Public NotInheritable Class EctdRegulatoryActivity
    Public Property ActivityId As String = String.Empty
    Public Property ApplicationId As String = String.Empty
    Public Property ActivityCode As String = String.Empty
    Public Property Title As String = String.Empty
    Public Property Revision As Long
    Public Property CreatedAtUtc As DateTimeOffset
    Public Property UpdatedAtUtc As DateTimeOffset
End Class

End Namespace
