' Plain mutable record for one dossier document: its section, title, inclusion and exclusion
' sequences, leaf operation, target, authored or imported leaf, and caller-set status flags, with
' no logic of its own.
Namespace Ectd
Public NotInheritable Class EctdDossierDocument
  Public Property Identity As String
  Public Property SectionPath As String
  Public Property Title As String
  Public Property SequenceNumber As String
  Public Property InclusionSequenceNumber As String
  ''' <summary>
  ''' Unlike the other string properties, which start as Nothing, this one starts as an empty
  ''' string.
  ''' </summary>
  Public Property ExclusionSequenceNumber As String = String.Empty
  Public Property Operation As EctdLeafOperation
  Public Property Target As EctdAuthoringLeafTargetIdentity
  Public Property AuthoredLeaf As EctdAuthoringLeaf
  Public Property ImportedLeaf As EctdStoredLeaf
  Public Property IsCurrent As Boolean
  Public Property IsSelectedSequence As Boolean
  Public Property CanChangeLifecycle As Boolean
End Class

End Namespace
