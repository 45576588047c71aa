Imports System.IO

Namespace Ectd
''' <summary>Séquence persistée importée depuis la source eCTD.</summary>
Public NotInheritable Class EctdStoredSequence
    Public Property SequenceNumber As String = String.Empty
    ''' <summary>
    ''' Root de la séquence relatif à la source stockée.
    ''' Chaîne vide si le index.xml est à la racine de la source.
    ''' </summary>
    Public Property SourceRootRelativePath As String = String.Empty
    Public Property IndexXmlRelativePath As String = String.Empty
    Public Property IchDtdVersion As String = String.Empty
    Public Property IchDtdSystemId As String = String.Empty
    Public Property RegionalXmlRelativePath As String = String.Empty
    Public Property RegionalDtdVersion As String = String.Empty
    Public Property RegionalDtdSystemId As String = String.Empty
    Public Property RegionalNamespaceUri As String = String.Empty
    Public Property SubmissionType As String = String.Empty
    Public Property SubmissionMode As String = String.Empty
    Public Property SubmissionUnitType As String = String.Empty
    Public Property AgencyCode As String = String.Empty
    Public Property ProcedureType As String = String.Empty
    Public Property RelatedSequenceNumber As String = String.Empty
    Public Property SubmissionDescription As String = String.Empty
    ''' <summary>Nombre de leaves présents dans la séquence, valeur historique conservée.</summary>
    Public Property LeafCount As Integer

    ''' <summary>
    ''' Nombre de leaves réellement actifs dans cette séquence, après application des opérations.
    ''' Les leaves marqués delete ou déjà supprimés ne sont pas comptés.
    ''' </summary>
    Public Property CurrentLeafCount As Integer
End Class

''' <summary>Leaf persisté depuis l'import read-only.</summary>
Public NotInheritable Class EctdStoredLeaf
    Public Property SequenceNumber As String = String.Empty
    Public Property Source As String = String.Empty
    Public Property SourceXmlRelativePath As String = String.Empty
    Public Property SourceXmlVirtualPath As String = String.Empty
    Public Property XmlElementPath As String = String.Empty
    Public Property LeafId As String = String.Empty
    Public Property Operation As String = String.Empty
    Public Property OperationRaw As String = String.Empty
    Public Property ModifiedFile As String = String.Empty
    Public Property ModifiedTargetXmlVirtualPath As String = String.Empty
    Public Property ModifiedTargetLeafId As String = String.Empty
    Public Property Href As String = String.Empty
    Public Property Title As String = String.Empty
    Public Property Checksum As String = String.Empty
    Public Property ChecksumType As String = String.Empty
    Public Property DocumentRelativePath As String = String.Empty
    Public Property WorkspaceRelativePath As String = String.Empty
    Public Property DocumentExists As Boolean?

    ''' <summary>
    ''' Vrai si le document copié dans la source stockée possède exactement
    ''' le hash SHA-256 déclaré par le leaf eCTD.
    ''' </summary>
    Public Property ChecksumMatches As Boolean?

    Public Property IsCurrent As Boolean

    ''' <summary>
    ''' Vrai si le leaf référence un document de backbone dans lots regional-xml.
    ''' Dans ce cas, Href sauvegarde le chemin relatif backbone/.../*.xml.
    ''' Les leaves de contenu chargés depuis Index*.xml conservent leur chemin original.
    ''' </summary>
    Public Property IsRegionalBackboneReference As Boolean

    ''' <summary>
    ''' Defaults to an empty JSON array, so an unset value still parses as a list.
    ''' </summary>
    Public Property AttributesJson As String = "[]"
End Class

''' <summary>Constat de structure non bloquant.</summary>
Public NotInheritable Class EctdStoredFinding
    Public Property Severity As String = String.Empty
    Public Property Code As String = String.Empty
    Public Property Message As String = String.Empty
    Public Property SequenceNumber As String = String.Empty
    Public Property SourceRelativePath As String = String.Empty
    Public Property LeafId As String = String.Empty
End Class

''' <summary>Lecture logique du projet ECTD persisté.</summary>
Public NotInheritable Class EctdProjectSnapshot
    Public Property ProjectFolder As String = String.Empty
    Public Property ProjectGuid As String = String.Empty
    Public Property ImportId As String = String.Empty
    Public Property ImportedAtUtc As DateTimeOffset
    Public Property SourceOriginalPath As String = String.Empty
    Public Property SourceStoredRelativePath As String = String.Empty
    Public Property SourceLayout As String = String.Empty
    Public Property SourceFileCount As Integer
    Public Property SourceTotalBytes As Long
    Public Property Sequences As New List(Of EctdStoredSequence)
    Public Property Leaves As New List(Of EctdStoredLeaf)
    Public Property Findings As New List(Of EctdStoredFinding)

    ''' <summary>
    ''' Chemin de la source eCTD stockée dans le projet.
    ''' Retourne une chaîne vide si le chemin relatif est absent, absolu,
    ''' invalide ou sort de la zone ECTD/SOURCES.
    ''' </summary>
    Public ReadOnly Property StoredSourcePath As String
        Get
            ' A blank project folder or relative path yields an empty string rather than a path.
            If String.IsNullOrWhiteSpace(ProjectFolder) OrElse
               String.IsNullOrWhiteSpace(SourceStoredRelativePath) Then
                Return String.Empty
            End If

            Try
                ' Path.Combine discards ProjectRoot when the second part is rooted, so an absolute
                ' stored path would escape the project; reject it first.
                If Path.IsPathRooted(SourceStoredRelativePath) Then
                    Return String.Empty
                End If

                ' GetFullPath collapses "." and ".." segments. Trimming the trailing separator
                ' keeps both roots in the same form for the prefix check below.
                Dim ProjectRoot As String =
                    Path.TrimEndingDirectorySeparator(Path.GetFullPath(ProjectFolder))

                Dim SourcesRoot As String =
                    Path.TrimEndingDirectorySeparator(
                        Path.GetFullPath(Path.Combine(ProjectRoot, "ECTD", "SOURCES")))

                ' The relative path is resolved against the project root, not against SOURCES, so
                ' it must itself start with ECTD/SOURCES.
                Dim FullPath As String =
                    Path.TrimEndingDirectorySeparator(
                        Path.GetFullPath(Path.Combine(ProjectRoot, SourceStoredRelativePath)))

                ' The separator is appended so that SOURCES itself and siblings such as
                ' ECTD/SOURCES2 fail the check. Because the check runs after normalization,
                ' ECTD/SOURCES/../x resolves to ProjectRoot/ECTD/x and is rejected. The comparison
                ' ignores case.
                If Not FullPath.StartsWith(
                    SourcesRoot & Path.DirectorySeparatorChar,
                    StringComparison.OrdinalIgnoreCase) Then

                    Return String.Empty
                End If

                ' Absolute normalized path, always below SOURCES and without a trailing separator.
                Return FullPath

            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse
                                       TypeOf ex Is NotSupportedException OrElse
                                       TypeOf ex Is PathTooLongException
                ' Only malformed or overlong path errors map to an empty string. Any other
                ' exception propagates to the caller.
                Return String.Empty

            End Try
        End Get
    End Property
End Class

''' <summary>
''' Entrée du fichier .source-files.json.
''' Décrit un fichier source visible ou caché copié dans ECTD/SOURCES.
''' </summary>
Public NotInheritable Class EctdSourceFileManifestEntry
    Public Property RelativePath As String = String.Empty
    Public Property Length As Long
    Public Property LastWriteTimeUtc As DateTime
    Public Property Sha256 As String = String.Empty
End Class
End Namespace
