' Builds a shared test project by writing two small fake-PDF files beside the project file, then
' sending one apply-changes request that creates sequence 0 for KZ and adds both files to section
' 01000. Documents fixes the names, DocumentContent derives each file's bytes from its name, and
' DocumentPath recomputes the stored file's location from an MD5 of those same bytes, so the three
' must stay in step. Export and RunProgramFailure wrap the application service and the
' command-line entry point, so each test can call them in one line.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports LorvaRo
Imports LorvaRo.ApplicationServices
Imports LorvaRo.Automation

''' <summary>
''' Setup for the validate, export and inspect tests: a created project (referent country KZ) with
''' sequence 0 and two documents in section 01000, added through apply-changes.
''' </summary>
Friend Module ExportTestProject
    ''' <summary>
    ''' Order matters to callers, because tests delete the stored file of Documents(1) to produce a
    ''' missing document.
    ''' </summary>
    Friend ReadOnly Documents As String() = {"Cover letter.pdf", "Quality summary.pdf"}

    Friend Function CreateWithTwoFiles() As String
        Dim projectPath = CreateProject()
        Dim section = EditTestData.Section(projectPath, "01000")
        Dim changes As New List(Of ProjectChange) From {New ProjectChange With {.Kind = "create-sequence", .SequenceNumber = 0, .CountryCode = "KZ"}}
        For Each name In Documents
            ' Source files go next to the project file, in the folder that the tests later delete
            ' as a whole.
            Dim source = Path.Combine(Path.GetDirectoryName(projectPath), name)
            File.WriteAllBytes(source, DocumentContent(name))
            Dim change = EditTestData.AddChange(source, section)
            ' The change takes the bare file name, so document names reported later by inspection
            ' match Documents exactly.
            change.Name = name
            changes.Add(change)
        Next
        Using application As New DossierApplication(AppContext.BaseDirectory)
            Dim applied = application.ApplyChanges(New ProjectChangesRequest With {
                .ProjectPath = projectPath, .ProjectGuid = EditTestData.ProjectGuid(projectPath), .RequestId = "setup", .Changes = changes}).Result
            ' Setup failures throw with the error code and details, so a broken setup doesn't
            ' surface only as an unrelated assertion failure later on.
            If Not applied.Success Then Throw New InvalidOperationException(applied.ErrorInfo.Code & ": " & applied.ErrorInfo.Details)
        End Using
        Return projectPath
    End Function

    Friend Function DocumentContent(name As String) As Byte()
        ' Each document gets distinct bytes and so a distinct hash: "Cover letter.pdf" becomes the
        ' bytes of "%PDF-1.4 Cover letter.pdf".
        Return Encoding.UTF8.GetBytes("%PDF-1.4 " & name)
    End Function

    ''' <summary>The physical file of one of the Documents.</summary>
    Friend Function DocumentPath(projectPath As String, name As String) As String
        ' Stored files live under 0000/FILES and are named by ToLegacyMd5 of the content's MD5
        ' plus ".pdf", so this holds only while the content is unchanged since setup.
        Return Path.Combine(projectPath, "0000", "FILES", DossierIntegrityHashProvider.ToLegacyMd5(MD5.HashData(DocumentContent(name))) & ".pdf")
    End Function

    ''' <summary>Exports sequence 0 through DossierApplication; configure may change the request.</summary>
    Friend Function Export(projectPath As String, outputDirectory As String, Optional configure As Action(Of RegulatoryExportRequest) = Nothing) As DossierApplicationCall(Of RegulatoryExportResult)
        Dim request As New RegulatoryExportRequest With {
            .ProjectPath = projectPath,
            .SequenceNumber = 0,
            .OutputDirectory = outputDirectory
        }
        ' configure runs after the defaults are set, so it can override the sequence, output
        ' directory, XML version, hash algorithm or output name.
        configure?.Invoke(request)
        Using application As New DossierApplication(AppContext.BaseDirectory)
            ' Returning inside Using still disposes the application once the call completes, and
            ' the caller gets both Result and Outcome.
            Return application.Export(request)
        End Using
    End Function

    ''' <summary>Runs Program.Main with stderr, where failures go, captured.</summary>
    Friend Function RunProgramFailure(ByRef errorOutput As String, ParamArray args As String()) As Integer
        Dim writer As New StringWriter()
        ' The original writer is kept so that Finally can restore it even if Main throws;
        ' otherwise later tests would write their errors into this StringWriter.
        Dim original = Console.Error
        Console.SetError(writer)
        Try
            Return Program.Main(args)
        Finally
            Console.SetError(original)
            ' The capture is read in Finally, so errorOutput holds whatever Main wrote, even when
            ' Main throws.
            errorOutput = writer.ToString()
        End Try
    End Function
End Module
