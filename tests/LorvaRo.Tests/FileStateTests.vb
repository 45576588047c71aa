' Tests three pieces of file-state persistence. Lifecycle and diagnostic states that
' DossierFileStateCatalog encodes as image indexes must decode back to the same states. The
' expanded SQL queries must hold no leftover $name$ tokens. DossierFileOperationStore must be able
' to set up its table and backfill legacy replace rows repeatedly without duplicates, which is
' checked in an in-memory SQLite database.
Imports System.Data.SQLite
Imports System.Text.RegularExpressions

Public Class FileStateTests
    <Fact>
    Public Sub StatesWrittenThroughTheCatalogReadBack()
        For Each lifecycle In {DossierFileLifecycleState.Draft, DossierFileLifecycleState.Active, DossierFileLifecycleState.PendingDelete,
                               DossierFileLifecycleState.PendingReplace, DossierFileLifecycleState.Excluded, DossierFileLifecycleState.Rejected}
            Dim image = DossierFileStateCatalog.GetLifecycleImageIndex(lifecycle)
            ' Round trip: the lifecycle image goes in as the current image and its selected-index
            ' counterpart as the selected image; with no diagnostic, decoding must return the
            ' lifecycle, a regular file and None.
            Dim plain = DossierFileStateCatalog.ResolveLegacy(image, DossierFileStateCatalog.GetSelectedImageIndex(image))
            Assert.Equal(lifecycle, plain.Lifecycle)
            Assert.Equal(DossierFileNodeKind.RegularDossierFile, plain.NodeKind)
            Assert.Equal(DossierFileDiagnosticState.None, plain.Diagnostic)

            For Each diagnostic In {DossierFileDiagnosticState.Temporary, DossierFileDiagnosticState.IntegrityFailure, DossierFileDiagnosticState.Missing,
                                    DossierFileDiagnosticState.Duplicate, DossierFileDiagnosticState.ReplacementConflict}
                ' A diagnostic image shown over the file keeps the file's image in the selected index.
                Dim shown = DossierFileStateCatalog.ResolveLegacy(DossierFileStateCatalog.GetDiagnosticImageIndex(diagnostic),
                                                                  DossierFileStateCatalog.GetSelectedImageIndex(image))
                ' The diagnostic image takes the place of the current image, so the lifecycle must
                ' come from the selected index alone, and UnderlyingImageIndex must give back the
                ' lifecycle image.
                Assert.Equal(lifecycle, shown.Lifecycle)
                Assert.Equal(diagnostic, shown.Diagnostic)
                Assert.Equal(image, shown.UnderlyingImageIndex)
                ' With an empty first argument, the diagnostic must be recovered from the image
                ' index alone.
                Assert.Equal(diagnostic, DossierFileDiagnosticPersistence.Resolve("", DossierFileStateCatalog.GetDiagnosticImageIndex(diagnostic)))
            Next
        Next

        ' These fixed indexes check node kinds that are decided from image indexes alone, with an
        ' empty first argument; index 0 must yield NotFile.
        Assert.Equal(DossierFileNodeKind.EmbeddedWordSource, DossierFileNodeKindPersistence.Resolve("", 22))
        Assert.Equal(DossierFileNodeKind.RegulatoryXml, DossierFileNodeKindPersistence.Resolve("", 14, DossierFileStateCatalog.GetSelectedImageIndex(40)))
        Assert.Equal(DossierFileNodeKind.NotFile, DossierFileNodeKindPersistence.Resolve("", 0))
        ' None has no diagnostic image, which the catalog signals with a negative index.
        Assert.True(DossierFileStateCatalog.GetDiagnosticImageIndex(DossierFileDiagnosticState.None) < 0)
    End Sub

    <Fact>
    Public Sub ExpandedQueriesHoldNoTokens()
        ' Matches a leftover placeholder such as $name$: a dollar sign, a letter, further word
        ' characters and a closing dollar sign.
        Dim token As New Regex("\$[A-Za-z]\w*\$")
        For Each sql In {SQLQueries.vTreeNodeDataInit, SQLQueries.v_AllFilesSequenceRecordsInit, SQLQueries.qExportXML,
                         SQLQueries.TOCquery, SQLQueries.vw_UpdateSequenceGuidsInit, SQLQueries.qClearEmbeddedWordSourceSequenceData}
            ' The failure message shows the first leftover token found.
            Assert.False(token.IsMatch(sql), token.Match(sql).Value)
        Next
    End Sub

    <Fact>
    Public Sub FileOperationsTableIsCreatedOnceAndKeepsItsRows()
        ' An in-memory database lives only as long as this open connection, so each run starts
        ' empty.
        Using connection As New SQLiteConnection("Data Source=:memory:;Version=3;")
            connection.Open()
            ' A minimal TreeNodeData holds one legacy replace, where node new replaced node old
            ' and both rows refer to sequence s2.
            Execute(connection, "CREATE TABLE TreeNodeData (NodeId TEXT, ReplacedNodeID TEXT, FileOperationType TEXT, SequenceInGuid TEXT, SequenceExGuid TEXT, MainCountryCode TEXT);" &
                                "INSERT INTO TreeNodeData VALUES ('old', NULL, 'replacedby', 's1', 's2', 'KZ'), ('new', 'old', 'new', 's2', NULL, 'KZ');")
            ' The table is created before the manual insert, so the second EnsureSchema call can
            ' show that it keeps an existing row.
            DossierFileOperationStore.EnsureSchema(connection, Nothing)
            Execute(connection, "INSERT INTO DossierFileOperations (OperationId, OperationType, NodeId, CreatedAt) VALUES ('op1', 'delete', 'x', '2026-01-01');")
            DossierFileOperationStore.EnsureSchema(connection, Nothing)
            ' Backfill runs twice, yet the total must stay at 2 (the manual op1 plus one replace),
            ' so a repeated backfill adds no duplicate.
            DossierFileOperationStore.BackfillLegacyReplaces(connection, Nothing)
            DossierFileOperationStore.BackfillLegacyReplaces(connection, Nothing)

            Assert.Equal(2L, CLng(Scalar(connection, "SELECT COUNT(*) FROM DossierFileOperations;")))
            ' The backfilled replace takes NodeId from the replacing row, TargetNodeId from its
            ' ReplacedNodeID, s2 as the sequence and KZ as the country.
            Assert.Equal("new|old|s2|KZ", CStr(Scalar(connection, "SELECT NodeId || '|' || TargetNodeId || '|' || SequenceNx || '|' || CountryCode FROM DossierFileOperations WHERE OperationType='replace';")))
        End Using
    End Sub

    Private Shared Sub Execute(connection As SQLiteConnection, sql As String)
        Using command As New SQLiteCommand(sql, connection)
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function Scalar(connection As SQLiteConnection, sql As String) As Object
        Using command As New SQLiteCommand(sql, connection)
            Return command.ExecuteScalar()
        End Using
    End Function
End Class
