' Assembly-internal input for the Module 1 write step: folders, sequence identity, metadata, the
' leaves to include and the policy, all set by the caller.
Imports LorvaRo.RegulatoryPacks

Namespace Ectd
    Friend NotInheritable Class EctdEuModule1WriteRequest
        Public Property ProjectFolder As String = String.Empty
        Public Property SequenceRoot As String = String.Empty
        Public Property SequenceId As String = String.Empty
        Public Property SequenceNumber As String = String.Empty
        Public Property Metadata As EctdEuModule1Metadata
        Public Property Leaves As IReadOnlyList(Of EctdAuthoringLeaf)
        Public Property Policy As EctdEuModule1Policy
    End Class
End Namespace
