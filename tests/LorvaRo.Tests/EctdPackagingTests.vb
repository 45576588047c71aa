Imports System.IO
Imports System.Security.Cryptography
Imports LorvaRo.Ectd
Imports LorvaRo.Ectd.Validation

Public Class EctdPackagingTests
    Implements IDisposable

    Private ReadOnly _project As String = Path.Combine(Path.GetTempPath(), "lorvaro-ectd-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_project)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_project) Then Directory.Delete(_project, True)
    End Sub

    Private Function Context() As DossierOperationContext
        Return DossierOperationContext.Create(DossierOperationKind.EctdValidation, Nothing)
    End Function

    <Fact>
    Public Sub DtdValidationRefusesALinkedUtilFolderAndAPathOutsideTheSequence()
        Dim sequenceRoot = Path.Combine(_project, "ECTD", "SOURCES", "src", "0000")
        Directory.CreateDirectory(Path.Combine(sequenceRoot, "util", "dtd"))
        File.WriteAllText(Path.Combine(sequenceRoot, "util", "dtd", "test.dtd"), "<!ELEMENT root EMPTY>")
        File.WriteAllText(Path.Combine(sequenceRoot, "index.xml"), "<?xml version=""1.0""?><!DOCTYPE root SYSTEM ""util/dtd/test.dtd""><root/>")
        Dim sequence As New EctdStoredSequence With {.SequenceNumber = "0000", .SourceRootRelativePath = "0000",
                                                     .IndexXmlRelativePath = "0000/index.xml", .IchDtdSystemId = "util/dtd/test.dtd"}
        Dim snapshot As New EctdProjectSnapshot With {.ProjectFolder = _project, .SourceStoredRelativePath = "ECTD/SOURCES/src"}
        snapshot.Sequences.Add(sequence)

        Assert.Empty(EctdImportedXmlDtdValidator.Validate(snapshot, False, Context()))

        ' The same DTD reached through a symbolic link is refused.
        Dim outside = Path.Combine(_project, "outside-dtd")
        Directory.Move(Path.Combine(sequenceRoot, "util", "dtd"), outside)
        Directory.CreateSymbolicLink(Path.Combine(sequenceRoot, "util", "dtd"), outside)
        Assert.Equal("INDEX_XML_DTD_RESOLUTION_BLOCKED", Assert.Single(EctdImportedXmlDtdValidator.Validate(snapshot, False, Context())).Code)

        sequence.IndexXmlRelativePath = "../outside/index.xml"
        Assert.Equal("INDEX_XML_DTD_PATH_INVALID", Assert.Single(EctdImportedXmlDtdValidator.Validate(snapshot, False, Context())).Code)
    End Sub

    <Fact>
    Public Sub WorkspaceDocumentsMustStayInsideTheProjectAndMatchTheirReceipt()
        Dim bytes = New Byte() {1, 2, 3, 4, 5}
        Dim sha = Convert.ToHexString(SHA256.HashData(bytes)).ToLowerInvariant()
        Directory.CreateDirectory(Path.Combine(_project, "ECTD", "WORK"))
        File.WriteAllBytes(Path.Combine(_project, "ECTD", "WORK", "doc.pdf"), bytes)
        Dim snapshot As New EctdProjectSnapshot With {.ProjectFolder = _project}
        Dim leaf As New EctdStoredLeaf With {.WorkspaceRelativePath = "ECTD/WORK/doc.pdf"}

        Dim resolved = EctdWorkspaceStorage.ResolveImportedDocument(snapshot, leaf)
        EctdWorkspaceStorage.VerifyFile(resolved, sha.ToUpperInvariant(), bytes.Length, True)
        ' Without the SHA-256 pass only the length is compared.
        EctdWorkspaceStorage.VerifyFile(resolved, New String("0"c, 64), bytes.Length, False)
        Assert.Throws(Of IOException)(Sub() EctdWorkspaceStorage.VerifyFile(resolved, New String("0"c, 64), bytes.Length, True))
        Assert.Throws(Of IOException)(Sub() EctdWorkspaceStorage.VerifyFile(resolved, sha, bytes.Length + 1, False))
        Assert.Throws(Of FileNotFoundException)(Sub() EctdWorkspaceStorage.VerifyFile(resolved & ".missing", sha, bytes.Length, False))

        leaf.WorkspaceRelativePath = "../elsewhere/doc.pdf"
        Assert.Throws(Of IOException)(Function() EctdWorkspaceStorage.ResolveImportedDocument(snapshot, leaf))
        Directory.CreateSymbolicLink(Path.Combine(_project, "ECTD", "LINK"), Path.Combine(_project, "ECTD", "WORK"))
        leaf.WorkspaceRelativePath = "ECTD/LINK/doc.pdf"
        Assert.Throws(Of IOException)(Function() EctdWorkspaceStorage.ResolveImportedDocument(snapshot, leaf))
    End Sub
End Class
