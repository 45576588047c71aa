' Checks backbone criteria of EctdEuVc82BackboneValidator against a one-sequence source tree
' written to a temp folder. BuildSequence writes three things: a PDF, an EU regional XML whose
' leaf points back at that PDF, and an index.xml listing both with MD5 checksums. It also writes
' index-md5.txt with the MD5 of the index. Its options rename the index, move the checksum file,
' or corrupt one checksum. It returns the snapshot describing the tree, so the unmodified tree
' passes every listed criterion and each variant fails one named criterion. EctdPackagingTests
' reuses BuildSequence as an import source.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports LorvaRo.Ectd
Imports LorvaRo.Ectd.Validation

Public Class EctdBackboneCriteriaTests

    ''' <summary>
    ''' The PDF text is fixed, so its MD5 can be computed for both leaves that point at it.
    ''' </summary>
    Private Const PdfText As String = "%PDF-1.4 qos"

    ''' <summary>Index name, index-md5.txt folder, and whether either checksum is wrong.</summary>
    Friend Shared Function BuildSequence(root As String,
                                          Optional indexName As String = "index.xml",
                                          Optional checksumFolder As String = "",
                                          Optional wrongIndexChecksum As Boolean = False,
                                          Optional wrongLeafChecksum As Boolean = False) As EctdProjectSnapshot
        ' The folders ECTD/SOURCES/src/0000 match the snapshot returned below: project root,
        ' stored source path, then the sequence root 0000.
        Dim sequenceRoot = Path.Combine(root, "ECTD", "SOURCES", "src", "0000")
        Directory.CreateDirectory(Path.Combine(sequenceRoot, "m2", "23-qos"))
        Directory.CreateDirectory(Path.Combine(sequenceRoot, "m1", "eu"))
        File.WriteAllText(Path.Combine(sequenceRoot, "m2", "23-qos", "qos.pdf"), PdfText)
        ' The regional XML is encoded before index.xml is written, because the index must carry
        ' the MD5 of these exact bytes. Its leaf href goes up two levels from m1/eu to the
        ' sequence root to reach the same PDF.
        Dim regionalBytes = Encoding.UTF8.GetBytes(
            "<?xml version=""1.0"" encoding=""UTF-8""?>" &
            "<eu:eu-backbone xmlns:eu=""http://europa.eu.int"" xmlns:xlink=""http://www.w3c.org/1999/xlink"">" &
            "<eu-envelope><envelope country=""ema""><sequence>0000</sequence></envelope></eu-envelope>" &
            "<m1-eu><m1-0-cover><specific country=""ema"">" & LeafXml("l2", "../../m2/23-qos/qos.pdf", HexMd5(Encoding.UTF8.GetBytes(PdfText))) &
            "</specific></m1-0-cover></m1-eu></eu:eu-backbone>")
        File.WriteAllBytes(Path.Combine(sequenceRoot, "m1", "eu", "eu-regional.xml"), regionalBytes)
        ' A wrong leaf checksum is 32 characters, the length of a hex MD5, so only its value
        ' differs from the real one.
        Dim leafChecksum = If(wrongLeafChecksum, New String("0"c, 32), HexMd5(Encoding.UTF8.GetBytes(PdfText)))
        Dim indexXml =
            "<?xml version=""1.0"" encoding=""UTF-8""?>" &
            "<!DOCTYPE ectd:ectd SYSTEM ""util/dtd/ich-ectd-3-2.dtd"">" &
            "<?xml-stylesheet type=""text/xsl"" href=""util/style/ectd-2-0.xsl""?>" &
            "<ectd:ectd xmlns:ectd=""http://www.ich.org/ectd"" xmlns:xlink=""http://www.w3c.org/1999/xlink"" dtd-version=""3.2"">" &
            "<m1-administrative-information-and-prescribing-information>" & LeafXml("l0", "m1/eu/eu-regional.xml", HexMd5(regionalBytes)) &
            "</m1-administrative-information-and-prescribing-information>" &
            "<m2-common-technical-document-summaries><m2-3-quality-overall-summary>" & LeafXml("l1", "m2/23-qos/qos.pdf", leafChecksum) &
            "</m2-3-quality-overall-summary></m2-common-technical-document-summaries></ectd:ectd>"
        ' The same bytes are written and hashed, so the checksum file matches the file on disk
        ' exactly.
        Dim indexBytes = Encoding.UTF8.GetBytes(indexXml)
        File.WriteAllBytes(Path.Combine(sequenceRoot, indexName), indexBytes)
        ' An empty checksumFolder puts index-md5.txt next to index.xml. Any other value puts it in
        ' that subfolder, which criterion 8.1 reports as misplaced.
        Dim checksumDirectory = Path.Combine(sequenceRoot, checksumFolder)
        Directory.CreateDirectory(checksumDirectory)
        ' A wrong index checksum is the MD5 of other text: well formed, but not the index's hash.
        File.WriteAllText(Path.Combine(checksumDirectory, "index-md5.txt"),
                          If(wrongIndexChecksum, HexMd5(Encoding.UTF8.GetBytes("other")), HexMd5(indexBytes)))
        ' IndexXmlRelativePath follows indexName, so a renamed index is still the file the
        ' validator opens.
        Return New EctdProjectSnapshot With {
            .ProjectFolder = root,
            .SourceStoredRelativePath = "ECTD/SOURCES/src",
            .Sequences = New List(Of EctdStoredSequence) From {
                New EctdStoredSequence With {
                    .SequenceNumber = "0000",
                    .SourceRootRelativePath = "0000",
                    .IndexXmlRelativePath = "0000/" & indexName,
                    .IchDtdSystemId = "util/dtd/ich-ectd-3-2.dtd"}}}
    End Function

    ''' <summary>
    ''' Each leaf uses its ID as its title and declares operation new with an md5 checksum.
    ''' </summary>
    Private Shared Function LeafXml(id As String, href As String, checksum As String) As String
        Return "<leaf ID=""" & id & """ operation=""new"" checksum-type=""md5"" checksum=""" & checksum &
               """ xlink:type=""simple"" xlink:href=""" & href & """><title>" & id & "</title></leaf>"
    End Function

    Private Shared Function HexMd5(bytes As Byte()) As String
        ' Lowercase hex is the form written into the XML and into the checksum file.
        Return Convert.ToHexString(MD5.HashData(bytes)).ToLowerInvariant()
    End Function

    Private Shared Function Run(criterionId As String, snapshot As EctdProjectSnapshot) As EctdEuVc82AssetValidationResult
        Return EctdEuVc82BackboneValidator.Validate(criterionId, snapshot,
            DossierOperationContext.Create(DossierOperationKind.EctdValidation))
    End Function

    ''' <summary>
    ''' Runs the test body in a temp folder that is deleted even when an assertion throws.
    ''' </summary>
    Private Shared Sub WithTempFolder(action As Action(Of String))
        Dim root = TestProjects.NewTempFolder()
        Try
            action(root)
        Finally
            TestProjects.DeleteFolder(root)
        End Try
    End Sub

    <Fact>
    Public Sub ConsistentSequencePassesPlacementNameAndChecksumCriteria()
        WithTempFolder(
            Sub(root)
                ' ValidateAll is the path EctdValidationEngine takes for every backbone rule.
                Dim results = EctdEuVc82BackboneValidator.ValidateAll(BuildSequence(root),
                    DossierOperationContext.Create(DossierOperationKind.EctdValidation))
                ' Each criterion in the list must pass on the unmodified tree. Indexing throws if
                ' ValidateAll returned no result for one, and a failure message names the outcome
                ' and the finding codes.
                For Each criterionId In {"7.1", "7.2", "7.3", "7.5", "7.6", "8.1", "8.2", "8.3", "9.1", "9.2", "11.1", "11.2", "11.6"}
                    Dim result = results(criterionId)
                    Assert.True(result.Outcome = EctdEuVc82AssetOutcome.Pass,
                                criterionId & ": " & result.Outcome.ToString() & " " & String.Join(" | ", result.Findings.Select(Function(item) item.Code)))
                Next
            End Sub)
    End Sub

    <Theory>
    <InlineData("8.3", "EU_VC82_8_3_INDEX_CHECKSUM_MISMATCH")>
    <InlineData("11.2", "EU_VC82_11_2_LEAF_CHECKSUM_MISMATCH")>
    Public Sub WrongChecksumFails(criterionId As String, expectedCode As String)
        WithTempFolder(
            Sub(root)
                ' Only the checksum that belongs to the criterion under test is corrupted; the
                ' other stays correct. The finding must name sequence 0000.
                Dim snapshot = BuildSequence(root, wrongIndexChecksum:=(criterionId = "8.3"), wrongLeafChecksum:=(criterionId = "11.2"))
                Dim result = Run(criterionId, snapshot)
                Assert.Equal(EctdEuVc82AssetOutcome.Fail, result.Outcome)
                Assert.Contains(result.Findings, Function(item) item.Code = expectedCode AndAlso item.SequenceNumber = "0000")
            End Sub)
    End Sub

    <Theory>
    <InlineData("7.2", "Index.xml", "", "EU_VC82_7_2_FILE_NAME_INVALID")>
    <InlineData("8.1", "index.xml", "m2", "EU_VC82_8_1_FILE_MISPLACED")>
    Public Sub MisnamedOrMisplacedFileFails(criterionId As String, indexName As String, checksumFolder As String, expectedCode As String)
        WithTempFolder(
            Sub(root)
                ' Index.xml differs from index.xml only in case, which fails 7.2. A checksum file
                ' in m2 instead of the sequence root fails 8.1.
                Dim snapshot = BuildSequence(root, indexName:=indexName, checksumFolder:=checksumFolder)
                Dim result = Run(criterionId, snapshot)
                Assert.Equal(EctdEuVc82AssetOutcome.Fail, result.Outcome)
                Assert.Contains(result.Findings, Function(item) item.Code = expectedCode)
            End Sub)
    End Sub

End Class
