' Plain data holders carry one Module 1 document change: an add or remove request goes in, and a
' mutation result comes out with the sequence, draft and leaf objects. No property is checked
' here, so every rule on these values is left to the code that reads them.
Imports LorvaRo.RegulatoryPacks

Namespace Ectd
    Public NotInheritable Class EctdEuModule1DocumentAddRequest
        Public Property ExistingLeafRecordId As String = String.Empty
        ''' <summary>
        ''' Long revision properties start at 0 and string properties at String.Empty, so an unset
        ''' field reaches readers as those values rather than as Nothing.
        ''' </summary>
        Public Property ExpectedLeafRevision As Long
        Public Property SequenceId As String = String.Empty
        Public Property ExpectedSequenceRevision As Long
        Public Property ExpectedDraftRevision As Long
        Public Property Metadata As EctdEuModule1Metadata
        Public Property SourceFilePath As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property Operation As EctdLeafOperation
        Public Property Target As EctdAuthoringLeafTargetIdentity
        Public Property Placement As EctdEuModule1LeafPlacement
        Public Property Policy As EctdEuModule1Policy
    End Class

    Public NotInheritable Class EctdEuModule1DocumentRemoveRequest
        Public Property SequenceId As String = String.Empty
        Public Property ExpectedSequenceRevision As Long
        Public Property ExpectedDraftRevision As Long
        Public Property Metadata As EctdEuModule1Metadata
        Public Property LeafRecordId As String = String.Empty
        Public Property ExpectedLeafRevision As Long
        Public Property Policy As EctdEuModule1Policy
    End Class

    Public NotInheritable Class EctdEuModule1DocumentMutationResult
        Public Property Sequence As EctdAuthoringSequence
        Public Property Draft As EctdEuModule1Draft
        Public Property Leaf As EctdAuthoringLeaf
        Public Property DetachedDocument As EctdAuthoringDocumentReference
    End Class
End Namespace
