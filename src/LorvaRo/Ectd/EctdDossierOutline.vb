' Holds a dossier outline as three read-only lists of root nodes, displayed leaves and diagnostic
' strings, each snapshotted from the sequences given at construction.
Option Strict On

Imports System.Collections.ObjectModel

Namespace Ectd
    Public NotInheritable Class EctdDossierOutline
        Public ReadOnly Property Roots As IReadOnlyList(Of EctdDossierOutlineNode)
        Public ReadOnly Property DisplayedLeaves As IReadOnlyList(Of EctdStoredLeaf)
        Public ReadOnly Property Diagnostics As IReadOnlyList(Of String)

        ''' <summary>
        ''' Each argument is enumerated once into a new list, so later changes to the caller's
        ''' sequences do not show through; a null argument throws.
        ''' </summary>
        Friend Sub New(
                roots As IEnumerable(Of EctdDossierOutlineNode),
                displayedLeaves As IEnumerable(Of EctdStoredLeaf),
                diagnostics As IEnumerable(Of String))
            _Roots = New ReadOnlyCollection(Of EctdDossierOutlineNode)(roots.ToList())
            _DisplayedLeaves = New ReadOnlyCollection(Of EctdStoredLeaf)(displayedLeaves.ToList())
            _Diagnostics = New ReadOnlyCollection(Of String)(diagnostics.ToList())
        End Sub
    End Class
End Namespace
