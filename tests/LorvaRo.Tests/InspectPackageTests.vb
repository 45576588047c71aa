' Runs the inspect_dossier_package tool through DossierToolDispatcher against packages built once
' by the ExportedPackage fixture, with one export per XML version. The tests check that both
' exported ZIPs pass inspection and that one appended byte in a stored document yields a single
' checksum mismatch. They also check that an XML in an unknown namespace fails to read, and that a
' schema-breaking XML is reported as an XSD finding only when a schema check is requested. Since
' the fixture is shared by the class, tests that write files put them in its root under distinct
' names.
Imports System.IO
Imports System.IO.Compression
Imports System.Text.Json
Imports System.Xml.Linq
Imports LorvaRo.AutomationHost

''' <summary>
''' Inspects packages exported from one project, through the MCP tool dispatcher.
''' </summary>
Public Class InspectPackageTests
    Implements IClassFixture(Of ExportedPackage)

    Private ReadOnly _package As ExportedPackage

    Public Sub New(package As ExportedPackage)
        _package = package
    End Sub

    ''' <summary>
    ''' The arguments are serialized from an anonymous object, so the JSON property names are
    ''' sourcePath and checkSchema exactly as written; each call uses a new dispatcher.
    ''' </summary>
    Private Shared Function Inspect(sourcePath As String, Optional checkSchema As Boolean = True) As JsonElement
        Using dispatcher As New DossierToolDispatcher(AppContext.BaseDirectory)
            Return dispatcher.Execute("inspect_dossier_package", JsonSerializer.SerializeToElement(New With {.sourcePath = sourcePath, .checkSchema = checkSchema}))
        End Using
    End Function

    ''' <summary>
    ''' Findings must be a JSON array of strings; GetProperty throws if the property is absent.
    ''' </summary>
    Private Shared Function Findings(result As JsonElement) As List(Of String)
        Return result.GetProperty("findings").EnumerateArray().Select(Function(item) item.GetString()).ToList()
    End Function

    <Theory>
    <InlineData("1.0.0")>
    <InlineData("1.1.0")>
    Public Sub InspectAcceptsTheExportedZip(xmlVersion As String)
        ' The indexer throws if the fixture didn't export that version.
        Dim result = Inspect(_package.ZipPaths(xmlVersion))
        Assert.True(result.GetProperty("success").GetBoolean())
        Assert.True(result.GetProperty("schemaChecked").GetBoolean())
        Assert.True(result.GetProperty("schemaValid").GetBoolean(), String.Join("; ", Findings(result)))
        Assert.True(result.GetProperty("valid").GetBoolean(), String.Join("; ", Findings(result)))
        Assert.Equal(xmlVersion, result.GetProperty("xmlVersion").GetString())
        Assert.Equal("KZ", result.GetProperty("countryCode").GetString())
        Dim inspected = result.GetProperty("documents").EnumerateArray().ToList()
        ' Names are compared after sorting, since document order in the package isn't asserted.
        Assert.Equal(ExportTestProject.Documents.OrderBy(Function(name) name), inspected.Select(Function(item) item.GetProperty("name").GetString()).OrderBy(Function(name) name))
        Assert.All(inspected, Sub(item)
                                  Assert.Equal("new", item.GetProperty("operation").GetString())
                                  Assert.Equal(0, item.GetProperty("sequenceNumber").GetInt32())
                              End Sub)
    End Sub

    <Fact>
    Public Sub InspectReportsAnAlteredDocument()
        Dim altered = Path.Combine(_package.Root, "altered.zip")
        ' The shared ZIP is copied before it is changed, so the other tests still see the
        ' original.
        File.Copy(_package.ZipPaths("1.0.0"), altered, True)
        Using archive = ZipFile.Open(altered, ZipArchiveMode.Update)
            ' Update mode writes the change back into the archive when the archive is disposed.
            Dim entry = archive.Entries.First(Function(item) item.FullName.StartsWith("0000/", StringComparison.Ordinal))
            Using stream = entry.Open()
                ' Appending one byte leaves the entry otherwise intact, so only its checksum stops
                ' matching.
                stream.Seek(0, SeekOrigin.End)
                stream.WriteByte(AscW("x"c))
            End Using
        End Using
        Dim result = Inspect(altered)
        Assert.True(result.GetProperty("success").GetBoolean())
        Assert.False(result.GetProperty("valid").GetBoolean())
        ' Only one document changed, so exactly one finding may start with "Checksum mismatch".
        Assert.Single(Findings(result), Function(item) item.StartsWith("Checksum mismatch", StringComparison.Ordinal))
    End Sub

    <Fact>
    Public Sub InspectFailsOnAnUnknownRoot()
        Dim xmlPath = Path.Combine(_package.Root, "unknown.xml")
        ' The root's local name is the same as in the package, but its namespace is not one the
        ' exported packages use.
        File.WriteAllText(xmlPath, "<DrugRegistrationDocDossierContentDetails xmlns=""urn:example:other""/>")
        Dim result = Inspect(xmlPath)
        ' An unreadable package makes the call itself fail, whereas a checksum mismatch still
        ' succeeds but is reported as not valid.
        Assert.False(result.GetProperty("success").GetBoolean())
        Assert.Equal("PACKAGE_READ_FAILED", result.GetProperty("error").GetProperty("code").GetString())
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub InspectChecksTheSchemaOnlyWhenAsked(checkSchema As Boolean)
        ' The exported XML without its registration kind breaks only the schema.
        Dim xmlPath = Path.Combine(_package.Root, "no-kind-" & checkSchema.ToString() & ".xml")
        ' Each theory case writes its own file, named after the parameter, so the two cases never
        ' share a file.
        Using archive = ZipFile.OpenRead(_package.ZipPaths("1.0.0"))
            Using stream = archive.Entries.Single(Function(item) item.FullName.EndsWith(".xml", StringComparison.Ordinal)).Open()
                Dim document = XDocument.Load(stream)
                ' Single requires exactly one RegistrationKindCode directly under the root; the
                ' rest of the document stays as exported.
                document.Root.Elements().Single(Function(item) item.Name.LocalName = "RegistrationKindCode").Remove()
                document.Save(xmlPath)
            End Using
        End Using
        Dim result = Inspect(xmlPath, checkSchema)
        Assert.Equal(checkSchema, result.GetProperty("schemaChecked").GetBoolean())
        ' XSD findings appear exactly when the check runs; without it, the missing element goes
        ' unreported.
        Assert.Equal(checkSchema, Findings(result).Any(Function(item) item.StartsWith("XSD", StringComparison.Ordinal)))
    End Sub
End Class

''' <summary>One project exported once in each XML version, shared by the inspection tests.</summary>
Public NotInheritable Class ExportedPackage
    Implements IDisposable

    Public ReadOnly Property Root As String
    ''' <summary>
    ''' Maps each XML version to the path of its exported ZIP.
    ''' </summary>
    Public ReadOnly Property ZipPaths As New Dictionary(Of String, String)()

    Public Sub New()
        Dim projectPath = CreateWithTwoFiles()
        Root = Path.GetDirectoryName(projectPath)
        For Each version In {"1.0.0", "1.1.0"}
            Dim exported = Export(projectPath, Root, Sub(request)
                                                         request.XmlVersion = version
                                                         ' Version 1.0.0 uses MD5 and 1.1.0 uses SHA-1, so
                                                         ' inspection is exercised with two hash algorithms.
                                                         request.HashAlgorithm = If(version = "1.0.0", "MD5", "SHA-1")
                                                         ' Distinct output names keep the second export from
                                                         ' being refused as an existing output.
                                                         request.OutputName = "package-" & version & ".zip"
                                                     End Sub)
            Assert.True(exported.Result.Success, exported.Result.ErrorInfo?.Code & " " & exported.Result.ErrorInfo?.Details)
            ZipPaths(version) = exported.Result.Artifacts.Single().Path
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deleting the project's parent folder also removes both ZIPs and every file the tests
        ' wrote into Root.
        DeleteFolder(Root)
    End Sub
End Class
