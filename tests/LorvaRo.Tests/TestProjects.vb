Imports System.Data.SQLite
Imports System.IO
Imports LorvaRo.ApplicationServices
Imports LorvaRo.Automation
Imports LorvaRo.Ectd

' Several tests redirect Console and run Program.Main; parallel test classes would mix their output.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared helpers: temp folders and a project created the way the program creates one.
''' </summary>
Friend Module TestProjects
    ''' <summary>An empty, existing folder under the temp path.</summary>
    Public Function NewTempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "lorvaro-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Creates a generic, mutual-recognition project with referent country KZ in a new temp folder
    ''' through DossierApplication and the assets beside the tests. Returns the project path.
    ''' </summary>
    Public Function CreateProject(Optional productName As String = "Test product") As String
        Dim projectPath = Path.Combine(NewTempFolder(), "project")
        Using application As New DossierApplication(AppContext.BaseDirectory)
            Dim created = application.CreateProject(NewCreateRequest(projectPath, productName))
            If Not created.Result.Success Then
                Throw New InvalidOperationException(created.Result.ErrorInfo?.Code & ": " & created.Result.ErrorInfo?.Details)
            End If
        End Using
        Return projectPath
    End Function

    Public Function NewCreateRequest(projectPath As String, Optional productName As String = "Test product", Optional requestId As String = "") As CreateProjectRequest
        Return New CreateProjectRequest With {
            .ProjectPath = projectPath,
            .RequestId = requestId,
            .ProductName = productName,
            .InternationalNonproprietaryName = "paracetamol",
            .MedicineType = "generic",
            .RegistrationKind = "mutual-recognition",
            .ReferentCountryCode = "KZ"
        }
    End Function

    ''' <summary>
    ''' Makes projectFolder a native eCTD project and returns its one draft sequence, holding one
    ''' Module 2 leaf with the given document attached.
    ''' </summary>
    Public Function CreateEctdDraftSequence(projectFolder As String, document As Byte()) As EctdAuthoringSequence
        Directory.CreateDirectory(Path.Combine(projectFolder, "PRSYS"))
        Using connection As New SQLiteConnection("Data Source=" & Path.Combine(projectFolder, "PRSYS", "ProjectDB.db") & ";Version=3;")
            connection.Open()
            ProjectMetadataStore.Upsert(connection, New ProjectMetadataRecord With {.ProjectGuid = Guid.NewGuid().ToString(), .DossierStandard = "ectd"})
            EctdProjectStore.EnsureSchema(connection)
        End Using
        Dim application = EctdLifecycleAuthoringService.CreateApplication(projectFolder, New EctdAuthoringApplicationCreateRequest With {.ApplicationCode = "APP"})
        Dim activity = EctdLifecycleAuthoringService.CreateRegulatoryActivity(projectFolder, New EctdRegulatoryActivityCreateRequest With {.ApplicationId = application.ApplicationId, .ActivityCode = "ACT"})
        Dim sequence = EctdLifecycleAuthoringService.CreateDraftSequence(projectFolder, New EctdDraftSequenceCreateRequest With {.ActivityId = activity.ActivityId, .SubmissionType = "initial", .SubmissionUnitType = "initial"})
        Dim source = Path.Combine(Path.GetTempPath(), "lorvaro-doc-" & Guid.NewGuid().ToString("N") & ".pdf")
        File.WriteAllBytes(source, document)
        Try
            EctdLifecycleAuthoringService.AttachDocumentAndUpsertDraftLeaf(projectFolder, sequence.SequenceId, sequence.Revision, source,
                New EctdDraftLeafWriteRequest With {.LeafId = "qos", .SourceXmlVirtualPath = sequence.SequenceNumber & "/index.xml",
                                                    .SectionPath = "m2-common-technical-document-summaries/m2-3-quality-overall-summary", .Title = "QOS"},
                "Quality Summary.pdf")
        Finally
            File.Delete(source)
        End Try
        Return EctdLifecycleAuthoringService.ReadSnapshot(projectFolder).Sequences.Single()
    End Function

    ''' <summary>Runs Program.Main with stdout captured.</summary>
    Public Function RunProgram(ByRef output As String, ParamArray args As String()) As Integer
        Dim writer As New StringWriter()
        Dim original = Console.Out
        Console.SetOut(writer)
        Try
            Return Program.Main(args)
        Finally
            Console.SetOut(original)
            output = writer.ToString()
        End Try
    End Function

    ''' <summary>Best-effort removal of a temp folder (or of a project's temp parent folder).</summary>
    Public Sub DeleteFolder(folder As String)
        Try
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub
End Module
