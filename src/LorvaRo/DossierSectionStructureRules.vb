''' <summary>Holds the structural metadata of one dossier section.</summary>
Public NotInheritable Class DossierSectionStructureMetadata
    ''' <summary>
    ''' These defaults equal the fallbacks of ResolveState and ResolveOrigin, so a new instance
    ''' matches one read from blank stored values.
    ''' </summary>
    Public Sub New()
        State = DossierSectionStructureState.Active
        Origin = DossierSectionStructureOrigin.Standard
        TemplateKey = String.Empty
    End Sub

    Public Property State As DossierSectionStructureState
    Public Property Origin As DossierSectionStructureOrigin
    Public Property TemplateKey As String

    ''' <summary>
    ''' Copies all three properties into a new instance. TemplateKey is an immutable string, so
    ''' changing the copy never affects the original.
    ''' </summary>
    Public Function Clone() As DossierSectionStructureMetadata
        Return New DossierSectionStructureMetadata() With {.State = State, .Origin = Origin, .TemplateKey = TemplateKey}
    End Function
End Class

''' <summary>Owns the serialized values of section structure metadata.</summary>
Public NotInheritable Class DossierSectionStructurePersistence
    Private Sub New()
    End Sub

    Public Const StateColumnName As String = "DossierSectionStructureState"
    Public Const OriginColumnName As String = "DossierSectionStructureOrigin"
    Public Const TemplateKeyColumnName As String = "DossierSectionTemplateKey"

    ''' <summary>
    ''' Any state other than Hidden or Excluded, including an undefined enum value, is written as
    ''' 'active'.
    ''' </summary>
    Public Shared Function SerializeState(value As DossierSectionStructureState) As String
        Select Case value
            Case DossierSectionStructureState.Hidden
                Return "hidden"
            Case DossierSectionStructureState.Excluded
                Return "excluded"
            Case Else
                Return "active"
        End Select
    End Function

    ''' <summary>
    ''' Trims and lower-cases before matching, so ' Hidden ' reads as Hidden. Null, blank or unknown
    ''' text falls back to Active, so Active, Hidden and Excluded each round-trip through
    ''' SerializeState.
    ''' </summary>
    Public Shared Function ResolveState(value As String) As DossierSectionStructureState
        Select Case (If(value, String.Empty)).Trim().ToLowerInvariant()
            Case "hidden"
                Return DossierSectionStructureState.Hidden
            Case "excluded"
                Return DossierSectionStructureState.Excluded
            Case Else
                Return DossierSectionStructureState.Active
        End Select
    End Function

    ''' <summary>
    ''' Any origin other than Custom or System is written as 'standard'.
    ''' </summary>
    Public Shared Function SerializeOrigin(value As DossierSectionStructureOrigin) As String
        Select Case value
            Case DossierSectionStructureOrigin.Custom
                Return "custom"
            Case DossierSectionStructureOrigin.System
                Return "system"
            Case Else
                Return "standard"
        End Select
    End Function

    ''' <summary>
    ''' Uses the same normalization as ResolveState. Unrecognized text yields Standard, which
    ''' CanDeleteSection never allows to be deleted.
    ''' </summary>
    Public Shared Function ResolveOrigin(value As String) As DossierSectionStructureOrigin
        Select Case (If(value, String.Empty)).Trim().ToLowerInvariant()
            Case "custom"
                Return DossierSectionStructureOrigin.Custom
            Case "system"
                Return DossierSectionStructureOrigin.System
            Case Else
                Return DossierSectionStructureOrigin.Standard
        End Select
    End Function
End Class

''' <summary>Centralizes structural section rules shared by data storage and interface logic.</summary>
Public NotInheritable Class DossierSectionStructurePolicy
    Private Sub New()
    End Sub

    Public Const OnDemandOtherDocumentsCode As String = "99999"

    ''' <summary>
    ''' True only for a root node, meaning a null or blank parent id, whose trimmed dossier code is
    ''' '99999' in any case. A nested node with that code returns False.
    ''' </summary>
    Public Shared Function IsOnDemandOtherDocumentsRoot(parentNodeId As String, dossierCode As String) As Boolean
        If Not String.IsNullOrWhiteSpace(parentNodeId) Then Return False
        Return String.Equals((If(dossierCode, String.Empty)).Trim(), OnDemandOtherDocumentsCode, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Any section with no files may be excluded, whatever its origin.
    ''' </summary>
    Public Shared Function CanExcludeSection(hasFiles As Boolean) As Boolean
        Return Not hasFiles
    End Function

    ''' <summary>
    ''' Stricter than exclusion: only Custom sections without files can be deleted, so Standard and
    ''' System sections can at most be excluded.
    ''' </summary>
    Public Shared Function CanDeleteSection(origin As DossierSectionStructureOrigin, hasFiles As Boolean) As Boolean
        Return origin = DossierSectionStructureOrigin.Custom AndAlso Not hasFiles
    End Function

    ''' <summary>
    ''' The decision always carries the expected indexes, and RequiresRepair is True if either index
    ''' differs. Example: current (0, 0) against expected (0, 2) needs repair, while (2, 2) against
    ''' (2, 2) does not.
    ''' </summary>
    Public Shared Function GetImageRepairDecision(
        currentImageIndex As Integer,
        currentSelectedImageIndex As Integer,
        expectedImageIndex As Integer,
        expectedSelectedImageIndex As Integer) As DossierSectionImageRepairDecision

        Return New DossierSectionImageRepairDecision(expectedImageIndex, expectedSelectedImageIndex,
                                                     currentImageIndex <> expectedImageIndex OrElse
                                                     currentSelectedImageIndex <> expectedSelectedImageIndex)
    End Function
End Class

''' <summary>Describes whether one canonical structure position needs interface repair.</summary>
Public NotInheritable Class DossierSectionImageRepairDecision
    ''' <summary>
    ''' All three values are set here and exposed read-only, so a decision never changes after it is
    ''' built.
    ''' </summary>
    Public Sub New(imageIndex As Integer, selectedImageIndex As Integer, requiresRepair As Boolean)
        Me.ImageIndex = imageIndex
        Me.SelectedImageIndex = selectedImageIndex
        Me.RequiresRepair = requiresRepair
    End Sub

    Public ReadOnly Property ImageIndex As Integer
    Public ReadOnly Property SelectedImageIndex As Integer
    Public ReadOnly Property RequiresRepair As Boolean
End Class
