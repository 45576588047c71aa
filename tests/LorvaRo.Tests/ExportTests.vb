' Exercises regulatory export end to end on the two-document project from ExportTestProject. The
' main test checks the ZIP layout, the artifact's SHA-256, and the XML namespace and checksum
' attributes for XML 1.0.0 and 1.1.0, then checks that a repeated output name is refused. A second
' test checks the refusals for a missing output folder, an unknown sequence and a deleted stored
' file, and a third drives the command line with an unsupported export kind. Each test deletes the
' project's parent folder in Finally.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Xml.Linq
Imports LorvaRo.ApplicationServices
Imports LorvaRo.Automation

Public Class ExportTests
    ''' <summary>
    ''' Single throws on zero or several XML entries, so reading the XML also checks that the
    ''' archive holds exactly one.
    ''' </summary>
    Private Shared Function ReadXml(zipPath As String) As XDocument
        Using archive = ZipFile.OpenRead(zipPath)
            Using stream = archive.Entries.Single(Function(entry) entry.FullName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase)).Open()
                Return XDocument.Load(stream)
            End Using
        End Using
    End Function

    <Fact>
    Public Sub ExportWritesTheSequenceZipWithXmlAndDocuments()
        Dim projectPath = CreateWithTwoFiles()
        Dim root = Path.GetDirectoryName(projectPath)
        Try
            Dim output = Path.Combine(root, "out")
            Directory.CreateDirectory(output)

            Dim exported = Export(projectPath, output)
            ' The ?. operators keep the failure message from throwing when ErrorInfo is Nothing.
            Assert.True(exported.Result.Success, exported.Result.ErrorInfo?.Code & " " & exported.Result.ErrorInfo?.Details)
            Dim artifact = exported.Result.Artifacts.Single()
            Assert.StartsWith("export_", artifact.FileName)
            ' The reported hash must be the lowercase hex SHA-256 of the file as it was written to
            ' disk.
            Assert.Equal(Convert.ToHexString(SHA256.HashData(File.ReadAllBytes(artifact.Path))).ToLowerInvariant(), artifact.Sha256)
            Using archive = ZipFile.OpenRead(artifact.Path)
                Assert.Single(archive.Entries, Function(entry) entry.FullName.EndsWith(".xml", StringComparison.Ordinal))
                ' Documents sit under the sequence folder 0000/, and with two Documents exactly
                ' two such entries are expected.
                Dim fileEntries = archive.Entries.Where(Function(entry) entry.FullName.StartsWith("0000/", StringComparison.Ordinal)).ToList()
                Assert.Equal(2, fileEntries.Count)
                Dim expected = ExportTestProject.Documents.Select(Function(name) File.ReadAllBytes(DocumentPath(projectPath, name))).ToList()
                For Each entry In fileEntries
                    Using stream = entry.Open(), copy As New MemoryStream()
                        stream.CopyTo(copy)
                        ' Entries are matched to stored files by content, not by name, so entry
                        ' order and naming inside the ZIP don't matter.
                        Assert.Contains(expected, Function(bytes) bytes.SequenceEqual(copy.ToArray()))
                    End Using
                Next
            End Using
            Dim xml10 = ReadXml(artifact.Path)
            Assert.Equal(RegulatoryXmlSchemaCatalog.GetDocumentNamespace(RegulatoryXmlSchemaCatalog.Version100Index), xml10.Root.Name.NamespaceName)
            ' The default export is XML 1.0.0, where every CHECK_ALG must read MD5; Assert.All
            ' also passes when no such element exists.
            Assert.All(xml10.Descendants().Where(Function(e) CStr(e.Attribute("AttributeKindName")) = "CHECK_ALG"), Sub(e) Assert.Equal("MD5", e.Value))

            ' The second export overrides the version, hash algorithm and output name, so it
            ' doesn't collide with the first artifact.
            Dim exported11 = Export(projectPath, output, Sub(request)
                                                            request.XmlVersion = "1.1.0"
                                                            request.HashAlgorithm = "SHA-256"
                                                            request.OutputName = "v11"
                                                        End Sub)
            Assert.True(exported11.Result.Success, exported11.Result.ErrorInfo?.Details)
            Dim xml11 = ReadXml(exported11.Result.Artifacts.Single().Path)
            Assert.Equal(RegulatoryXmlSchemaCatalog.GetDocumentNamespace(RegulatoryXmlSchemaCatalog.Version110Index), xml11.Root.Name.NamespaceName)
            Dim sha256Values = ExportTestProject.Documents.Select(Function(name) Convert.ToHexString(SHA256.HashData(File.ReadAllBytes(DocumentPath(projectPath, name))))).ToList()
            ' ToHexString gives uppercase hex, so the comparison below ignores case and the XML
            ' may use either case.
            Dim checksums = xml11.Descendants().Where(Function(e) CStr(e.Attribute("AttributeKindName")) = "CHECKSUMM").Select(Function(e) e.Value).ToList()
            Assert.Equal(2, checksums.Count)
            Assert.All(checksums, Sub(value) Assert.Contains(value, sha256Values, StringComparer.OrdinalIgnoreCase))
            Assert.All(xml11.Descendants().Where(Function(e) CStr(e.Attribute("AttributeKindName")) = "CHECK_ALG"), Sub(e) Assert.Equal("SHA-256", e.Value))

            ' The same output name again is refused.
            Dim again = Export(projectPath, output, Sub(request) request.OutputName = "v11")
            ' Reusing the name v11 in the same folder yields OUTPUT_ALREADY_EXISTS, which maps to
            ' the Conflict outcome.
            Assert.Equal("OUTPUT_ALREADY_EXISTS", again.Result.ErrorInfo.Code)
            Assert.Equal(DossierApplicationOutcome.Conflict, again.Outcome)
        Finally
            DeleteFolder(root)
        End Try
    End Sub

    <Fact>
    Public Sub ExportRefusesAMissingOutputFolderSequenceOrDocument()
        Dim projectPath = CreateWithTwoFiles()
        Dim root = Path.GetDirectoryName(projectPath)
        Try
            ' The "missing" subfolder is never created before this call.
            Dim noFolder = Export(projectPath, Path.Combine(root, "missing"))
            Assert.Equal("OUTPUT_DIRECTORY_NOT_FOUND", noFolder.Result.ErrorInfo.Code)
            Assert.Equal(DossierApplicationOutcome.InvalidRequest, noFolder.Outcome)

            ' Only sequence 0 exists in the project, so sequence 5 has no match.
            Dim noSequence = Export(projectPath, root, Sub(request) request.SequenceNumber = 5)
            Assert.Equal("SEQUENCE_NOT_FOUND", noSequence.Result.ErrorInfo.Code)
            Assert.Equal(DossierApplicationOutcome.InvalidRequest, noSequence.Outcome)

            ' Deleting the second document's stored file after setup leaves the sequence pointing
            ' at a file that no longer exists.
            File.Delete(DocumentPath(projectPath, ExportTestProject.Documents(1)))
            Dim noDocument = Export(projectPath, root)
            Assert.Equal("SOURCE_FILE_MISSING", noDocument.Result.ErrorInfo.Code)
            ' The failed export must leave no partial ZIP behind in root.
            Assert.Empty(Directory.GetFiles(root, "*.zip"))
        Finally
            DeleteFolder(root)
        End Try
    End Sub

    <Fact>
    Public Sub ExportCommandRefusesAnotherKind()
        Dim root = NewTempFolder()
        Try
            Dim errorOutput As String = Nothing
            ' The quotes in the next assertion require the error code to appear as a quoted string
            ' on stderr.
            Assert.Equal(2, RunProgramFailure(errorOutput, "export", "--path", root, "--kind", "other", "--sequence", "0", "--output-dir", root))
            Assert.Contains("""UNSUPPORTED_EXPORT_KIND""", errorOutput)
        Finally
            DeleteFolder(root)
        End Try
    End Sub
End Class
