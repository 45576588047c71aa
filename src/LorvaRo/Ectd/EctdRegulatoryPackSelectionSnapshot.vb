' Captures one immutable result of regulatory pack selection: whether the catalog was inspected,
' how many catalog issues it had, the current bindings, the offered candidates and any rejected
' selections. The constructor fixes everything at once. Both lists are copied into read-only
' collections, so later changes to the caller's sequences do not reach this snapshot.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel

Namespace Ectd

    ''' <summary>
    ''' Immutable selection snapshot для regulatory pack.
    ''' </summary>
    Public NotInheritable Class EctdRegulatoryPackSelectionSnapshot
        Private ReadOnly _candidates As IReadOnlyList(Of EctdRegulatoryPackCandidate)
        Private ReadOnly _selectionIssues As IReadOnlyList(Of EctdRegulatoryPackSelectionIssue)

        Friend Sub New(catalogInspected As Boolean,
                       catalogIssueCount As Integer,
                       bindings As EctdRegulatoryPackBindingSnapshot,
                       candidates As IEnumerable(Of EctdRegulatoryPackCandidate),
                       Optional selectionIssues As IEnumerable(Of EctdRegulatoryPackSelectionIssue) = Nothing)
            ' Bindings are mandatory, while candidates and selection issues may be passed as
            ' Nothing.
            If bindings Is Nothing Then
                Throw New ArgumentNullException(NameOf(bindings))
            End If

            _CatalogInspected = catalogInspected
            ' Negative counts are clamped to zero: -3 becomes 0, while 5 stays 5.
            _CatalogIssueCount = Math.Max(0, catalogIssueCount)
            _Bindings = bindings
            ' Nothing becomes an empty list, and ToList enumerates the source once, keeping its
            ' order.
            _candidates = New ReadOnlyCollection(Of EctdRegulatoryPackCandidate)(
                If(candidates, Enumerable.Empty(Of EctdRegulatoryPackCandidate)()).ToList())
            _selectionIssues = New ReadOnlyCollection(Of EctdRegulatoryPackSelectionIssue)(
                If(selectionIssues, Enumerable.Empty(Of EctdRegulatoryPackSelectionIssue)()).ToList())
        End Sub

        Public ReadOnly Property CatalogInspected As Boolean
        Public ReadOnly Property CatalogIssueCount As Integer

        Public ReadOnly Property Bindings As EctdRegulatoryPackBindingSnapshot
        Public ReadOnly Property Candidates As IReadOnlyList(Of EctdRegulatoryPackCandidate)
            Get
                Return _candidates
            End Get
        End Property

        Public ReadOnly Property SelectionIssues As IReadOnlyList(Of EctdRegulatoryPackSelectionIssue)
            Get
                Return _selectionIssues
            End Get
        End Property

    End Class

End Namespace
