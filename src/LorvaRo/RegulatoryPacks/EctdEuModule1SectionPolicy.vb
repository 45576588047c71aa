' Two read-only value holders for EU Module 1 regulatory data: one describes a single section,
' with its id, parent path, rank and wrapper, and the other holds the lists of allowed codes.
' Their constructors are Friend, so only code in the same assembly can build them. Each
' constructor copies its input sequences into new lists when it runs, so later changes to the
' caller's collections do not show through these objects.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace RegulatoryPacks

    Public NotInheritable Class EctdEuModule1SectionPolicy

        Friend Sub New(sectionId As String, parentPath As IEnumerable(Of String), rank As Integer, wrapper As String)
            _SectionId = sectionId
            ' ToList enumerates parentPath once and copies it, so a lazy or mutable source is
            ' fixed at this moment; a Nothing sequence fails here instead of later.
            _ParentPath = New ReadOnlyCollection(Of String)(parentPath.ToList())
            _Rank = rank
            _Wrapper = wrapper
        End Sub

        Public ReadOnly Property SectionId As String
        Public ReadOnly Property ParentPath As IReadOnlyList(Of String)
        Public ReadOnly Property Rank As Integer
        Public ReadOnly Property Wrapper As String
    End Class


    Public NotInheritable Class EctdEuModule1ControlledValues

        Friend Sub New(
            envelopeCountries As IEnumerable(Of String),
            placementCountries As IEnumerable(Of String),
            languages As IEnumerable(Of String),
            submissionTypes As IEnumerable(Of String),
            submissionModes As IEnumerable(Of String),
            submissionUnitTypes As IEnumerable(Of String),
            agencyCodes As IEnumerable(Of String),
            procedureTypes As IEnumerable(Of String),
            piDocumentTypes As IEnumerable(Of String))

            _EnvelopeCountries = Freeze(envelopeCountries)
            _PlacementCountries = Freeze(placementCountries)
            _Languages = Freeze(languages)
            _SubmissionTypes = Freeze(submissionTypes)
            _SubmissionModes = Freeze(submissionModes)
            _SubmissionUnitTypes = Freeze(submissionUnitTypes)
            _AgencyCodes = Freeze(agencyCodes)
            _ProcedureTypes = Freeze(procedureTypes)
            _PiDocumentTypes = Freeze(piDocumentTypes)
        End Sub

        Public ReadOnly Property EnvelopeCountries As IReadOnlyList(Of String)
        Public ReadOnly Property PlacementCountries As IReadOnlyList(Of String)
        Public ReadOnly Property Languages As IReadOnlyList(Of String)
        Public ReadOnly Property SubmissionTypes As IReadOnlyList(Of String)
        Public ReadOnly Property SubmissionModes As IReadOnlyList(Of String)
        Public ReadOnly Property SubmissionUnitTypes As IReadOnlyList(Of String)
        Public ReadOnly Property AgencyCodes As IReadOnlyList(Of String)
        Public ReadOnly Property ProcedureTypes As IReadOnlyList(Of String)
        Public ReadOnly Property PiDocumentTypes As IReadOnlyList(Of String)

        ''' <summary>
        ''' Copies the sequence with ToList, then wraps the copy read-only, so the lists on these
        ''' properties cannot be changed by callers or by the original source.
        ''' </summary>
        Private Shared Function Freeze(values As IEnumerable(Of String)) As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(values.ToList())
        End Function
    End Class
End Namespace
