' Builds an immutable, bindable view of one resolved regulatory pack. The constructor copies
' identity and readiness fields from an EctdResolvedRegulatoryPack once. It snapshots the missing
' asset ids into a sorted read-only list and stores the eligibility values the caller supplies.
' The derived members read only that copied state: RequiresReliabilityAcknowledgement tests the
' scope status, and CreateExactReference packages the four fields that pin an exact pack
' selection.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel
Imports LorvaRo.RegulatoryPacks

Namespace Ectd

    ''' <summary>
    ''' Доступный regulatory pack catalog entry, готовый для безопасного UI binding.
    '''
    ''' Объект сохраняет identity fields и readiness-метаданные pack. <see cref="MissingAssetIds"/>
    ''' перечисляет отсутствующие asset-ids в стабильном порядке.
    ''' </summary>
    Public NotInheritable Class EctdRegulatoryPackCandidate
        ''' <summary>
        ''' Sorted copy built once in the constructor; later changes to the resolved pack's
        ''' collection are not seen through this list.
        ''' </summary>
        Private ReadOnly _missingAssetIds As IReadOnlyList(Of String)

        Friend Sub New(resolved As EctdResolvedRegulatoryPack,
                       eligible As Boolean,
                       eligibilityReasonCode As String,
                       eligibilityReason As String)
            ' A null resolved pack is rejected before any copying, since every property below
            ' comes from it.
            If resolved Is Nothing Then
                Throw New ArgumentNullException(NameOf(resolved))
            End If

            ProfileId = resolved.ProfileId
            DisplayName = resolved.DisplayName
            PackId = resolved.PackId
            PackVersion = resolved.PackVersion
            ManifestSha256 = resolved.ManifestSha256
            Region = resolved.Region
            Standard = resolved.Standard
            StandardVersion = resolved.StandardVersion
            RegionalModuleVersion = resolved.RegionalModuleVersion
            ValidationRulesVersion = resolved.ValidationRulesVersion
            ScopeStatus = resolved.ScopeStatus
            SnapshotDate = resolved.SnapshotDate
            Readiness = resolved.Readiness
            ' Sorting is case-insensitive first, then ordinal to break ties between ids that
            ' differ only in case, so the order is deterministic: "b", "A", "a" becomes "A", "a",
            ' "b".
            _missingAssetIds = New ReadOnlyCollection(Of String)(
                resolved.MissingAssetIds.OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase) _
                                        .ThenBy(Function(item) item, StringComparer.Ordinal) _
                                        .ToList())
            ' Eligibility is stored exactly as the caller decided it; nothing here recomputes it
            ' from Readiness or MissingAssetIds.
            Me.Eligible = eligible
            ' A null reason code or reason text becomes an empty string, so UI bindings never
            ' receive Nothing for these two.
            Me.EligibilityReasonCode = If(eligibilityReasonCode, String.Empty)
            Me.EligibilityReason = If(eligibilityReason, String.Empty)
        End Sub

        Public ReadOnly Property ProfileId As String
        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property PackId As String
        Public ReadOnly Property PackVersion As String
        Public ReadOnly Property ManifestSha256 As String
        Public ReadOnly Property Region As String
        Public ReadOnly Property Standard As String
        Public ReadOnly Property StandardVersion As String
        Public ReadOnly Property RegionalModuleVersion As String
        Public ReadOnly Property ValidationRulesVersion As String
        Public ReadOnly Property ScopeStatus As String
        Public ReadOnly Property SnapshotDate As String
        Public ReadOnly Property Readiness As EctdRegulatoryPackReadiness
        Public ReadOnly Property MissingAssetIds As IReadOnlyList(Of String)
            Get
                ' Returns the same read-only list instance on every call.
                Return _missingAssetIds
            End Get
        End Property

        ''' <summary>
        ''' True, если candidate может стать выбором в workspace.
        ''' </summary>
        Public ReadOnly Property Eligible As Boolean
        Public ReadOnly Property EligibilityReasonCode As String
        Public ReadOnly Property EligibilityReason As String
        Public ReadOnly Property RequiresReliabilityAcknowledgement As Boolean
            Get
                ' Only the scope status "unverified-reference", in any letter case, requires
                ' acknowledgement; any other value, including Nothing, yields False.
                Return String.Equals(ScopeStatus, "unverified-reference", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' Создает точную selection reference (profile, pack, version, manifest hash).
        ''' </summary>
        Public Function CreateExactReference() As EctdRegulatoryPackReference
            ' The reference carries only profile, pack id, version and manifest hash; region,
            ' standard, readiness and eligibility are not part of it.
            Return New EctdRegulatoryPackReference() With {
                .ProfileId = ProfileId,
                .PackId = PackId,
                .PackVersion = PackVersion,
                .ManifestSha256 = ManifestSha256
            }
        End Function

    End Class

End Namespace
