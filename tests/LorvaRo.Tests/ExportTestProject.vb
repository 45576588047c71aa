Imports System.Data.SQLite
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports LorvaRo
Imports LorvaRo.ApplicationServices
Imports LorvaRo.Automation

''' <summary>
''' Setup for the validate, export and inspect tests: a created project (referent country KZ) with
''' sequence 0 and two documents. Until apply-changes exists, the documents are added as that job
''' stores them: the file under 0000/FILES named by its MD5LikeHash and a tree row (document code
''' from its section) with the stored hashes, written through the project's own workspace.
''' </summary>
Friend Module ExportTestProject
    Friend ReadOnly Documents As String() = {"Cover letter.pdf", "Quality summary.pdf"}

    Friend Function CreateWithTwoFiles() As String
        Dim projectPath = CreateProject()
        Dim databasePath = Path.Combine(projectPath, "PRSYS", "ProjectDB.db")
        Using workspace As New ProjectDatabaseWorkspace()
            Dim connection = workspace.Load(databasePath)
            Dim sequenceId = Guid.NewGuid().ToString()
            Using command As New SQLiteCommand("INSERT INTO Sequences (SequenceNx, SequenceNum, SequenceCountryCode, SequenceProtectTypeNx, SeqApplTypeNx) VALUES (@id, 0, '', 0, 0);", connection)
                command.Parameters.AddWithValue("@id", sequenceId)
                command.ExecuteNonQuery()
            End Using
            Dim section As New DataTable()
            Using adapter As New SQLiteDataAdapter("SELECT NodeId, EaesDocCode, MainCTDNum FROM TreeNodeData WHERE COALESCE(EaesDocCode,'')<>'' AND COALESCE(MainCTDNum,'')<>'' ORDER BY ID LIMIT 1;", connection)
                adapter.Fill(section)
            End Using
            Directory.CreateDirectory(Path.Combine(projectPath, "0000", "FILES"))
            For Each name In Documents
                Dim content = DocumentContent(name)
                Dim md5Bytes = MD5.HashData(content)
                Dim legacy = DossierIntegrityHashProvider.ToLegacyMd5(md5Bytes)
                File.WriteAllBytes(DocumentPath(projectPath, name), content)
                Using command As New SQLiteCommand("INSERT INTO TreeNodeData (NodeId, MainNodeID, ImageIndex, SelectedImageIndex, DossierFileNodeKind, FileName, MainDrugRegistrationDocCode, MainCountryCode, MainCTDNum, FilePath, MD5LikeHash, Md5Hash, Sha1Hash, Sha256Hash, DossierAddDate, FileOperationType, SequenceInGuid) " &
                                                   "VALUES (@node, @parent, @image, @image, 'regular', @name, @code, '', @ctd, @path, @legacy, @md5, @sha1, @sha256, '2026-12-01', 'new', @sequence);", connection)
                    command.Parameters.AddWithValue("@node", Guid.NewGuid().ToString())
                    command.Parameters.AddWithValue("@parent", section.Rows(0)("NodeId"))
                    command.Parameters.AddWithValue("@image", DossierFileStateCatalog.GetLifecycleImageIndex(DossierFileLifecycleState.Draft))
                    command.Parameters.AddWithValue("@name", name)
                    command.Parameters.AddWithValue("@code", section.Rows(0)("EaesDocCode"))
                    command.Parameters.AddWithValue("@ctd", section.Rows(0)("MainCTDNum"))
                    command.Parameters.AddWithValue("@path", "0000\FILES\" & legacy & ".pdf")
                    command.Parameters.AddWithValue("@legacy", legacy)
                    command.Parameters.AddWithValue("@md5", Convert.ToHexString(md5Bytes))
                    command.Parameters.AddWithValue("@sha1", Convert.ToHexString(SHA1.HashData(content)))
                    command.Parameters.AddWithValue("@sha256", Convert.ToHexString(SHA256.HashData(content)))
                    command.Parameters.AddWithValue("@sequence", sequenceId)
                    command.ExecuteNonQuery()
                End Using
            Next
            workspace.Save(databasePath, databasePath)
        End Using
        Return projectPath
    End Function

    Friend Function DocumentContent(name As String) As Byte()
        Return Encoding.UTF8.GetBytes("%PDF-1.4 " & name)
    End Function

    ''' <summary>The physical file of one of the Documents.</summary>
    Friend Function DocumentPath(projectPath As String, name As String) As String
        Return Path.Combine(projectPath, "0000", "FILES", DossierIntegrityHashProvider.ToLegacyMd5(MD5.HashData(DocumentContent(name))) & ".pdf")
    End Function

    ''' <summary>Exports sequence 0 through DossierApplication; configure may change the request.</summary>
    Friend Function Export(projectPath As String, outputDirectory As String, Optional configure As Action(Of RegulatoryExportRequest) = Nothing) As DossierApplicationCall(Of RegulatoryExportResult)
        Dim request As New RegulatoryExportRequest With {
            .ProjectPath = projectPath,
            .SequenceNumber = 0,
            .OutputDirectory = outputDirectory
        }
        configure?.Invoke(request)
        Using application As New DossierApplication(AppContext.BaseDirectory)
            Return application.Export(request)
        End Using
    End Function

    ''' <summary>Runs Program.Main with stderr, where failures go, captured.</summary>
    Friend Function RunProgramFailure(ByRef errorOutput As String, ParamArray args As String()) As Integer
        Dim writer As New StringWriter()
        Dim original = Console.Error
        Console.SetError(writer)
        Try
            Return Program.Main(args)
        Finally
            Console.SetError(original)
            errorOutput = writer.ToString()
        End Try
    End Function
End Module
