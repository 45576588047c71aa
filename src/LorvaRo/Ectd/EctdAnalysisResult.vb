' Holds the result of analysing a source: its path, layout, sequences, current leaf view and
' findings. The constructor copies each input sequence into a read-only collection. HasErrors is
' derived from Findings each time it is read.
Imports System.Collections.ObjectModel
Namespace Ectd
Public NotInheritable Class EctdAnalysisResult

    Friend Sub New(sourcePath As String,
            layout As EctdSourceLayout,
            sequences As IEnumerable(Of EctdSequence),
            currentView As IEnumerable(Of EctdLeaf),
            findings As IEnumerable(Of EctdFinding))

        Me.SourcePath = sourcePath
        Me.Layout = layout
        ' ToList takes a snapshot, so later changes to the caller's enumerable do not show
        ' through. Passing Nothing here throws.
        Me.Sequences = New ReadOnlyCollection(Of EctdSequence)(sequences.ToList())
        Me.CurrentView = New ReadOnlyCollection(Of EctdLeaf)(currentView.ToList())
        Me.Findings = New ReadOnlyCollection(Of EctdFinding)(findings.ToList())

    End Sub

    Public ReadOnly Property SourcePath As String

    Public ReadOnly Property Layout As EctdSourceLayout

    Public ReadOnly Property Sequences As IReadOnlyList(Of EctdSequence)

    Public ReadOnly Property CurrentView As IReadOnlyList(Of EctdLeaf)

    Public ReadOnly Property Findings As IReadOnlyList(Of EctdFinding)

    Public ReadOnly Property HasErrors As Boolean
        Get
            ' This is not cached. An empty Findings list gives False, and a single Error finding
            ' gives True.
            Return Findings.Any(Function(finding) finding.Severity = EctdFindingSeverity.Error)
        End Get
    End Property

End Class
End Namespace
