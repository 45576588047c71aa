' Starts the built program as a separate process in MCP server mode with writes allowed, and
' drives it over redirected standard input and output, one JSON-RPC line at a time. A local send
' function writes one request and blocks for exactly one answer line. callTool wraps send with an
' increasing id and checks that the answer is not a tool error. The test takes a dossier through
' creation, status, edits, reading, validation, export, package inspection and reverse validation,
' with later steps using values returned earlier (the project GUID, the exported zip path). It
' then closes input and expects a clean exit.
Imports System.IO
Imports System.Text.Json

''' <summary>
''' The program as a standalone MCP server: `dotnet App.dll mcp --allow-writes` started as a
''' process, one JSON-RPC message a line on its standard input and output.
''' </summary>
Public Class McpServerTests
    <Fact>
    Public Sub EveryToolRunsEndToEndThroughTheStdioServer()
        Dim folder = TestProjects.NewTempFolder()
        Dim projectPath = Path.Combine(folder, "project")
        Dim outputDirectory = Path.Combine(folder, "out")
        Directory.CreateDirectory(outputDirectory)
        Dim pdf = EditTestData.WritePdf(folder, "a.pdf", "mcp")
        ' Falls back to "dotnet" on PATH when the test host does not give its own host path in
        ' DOTNET_HOST_PATH.
        Dim start As New ProcessStartInfo(If(Environment.GetEnvironmentVariable("DOTNET_HOST_PATH"), "dotnet")) With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False}
        For Each argument In {Path.Combine(AppContext.BaseDirectory, "App.dll"), "mcp", "--allow-writes"}
            start.ArgumentList.Add(argument)
        Next
        Dim server = Process.Start(start)
        ' Standard error is drained in the background from the start, because a redirected pipe
        ' that nobody reads can fill up and block the server. Its text is used only to enrich a
        ' failure message.
        Dim errors = server.StandardError.ReadToEndAsync()
        Dim nextId = 0
        Dim send = Function(line As String) As JsonElement
                       server.StandardInput.WriteLine(line)
                       server.StandardInput.Flush()
                       ' One request must yield one line. A Nothing result means the server closed
                       ' its output, and that and 60 seconds of silence are both reported as a
                       ' timeout naming the request.
                       Dim answer = server.StandardOutput.ReadLineAsync()
                       If Not answer.Wait(TimeSpan.FromSeconds(60)) OrElse answer.Result Is Nothing Then
                           Throw New TimeoutException("No answer to: " & line)
                       End If
                       ' Clone detaches the element from the parsed document, so it stays usable
                       ' after the document is gone.
                       Return JsonDocument.Parse(answer.Result).RootElement.Clone()
                   End Function
        Dim callTool = Function(name As String, arguments As Object) As JsonElement
                           ' nextId is shared with the initialize step below, which uses id 1, so
                           ' tool calls start at id 2.
                           nextId += 1
                           Dim answer = send(JsonSerializer.Serialize(New With {.jsonrpc = "2.0", .id = nextId, .method = "tools/call",
                                                                                   .params = New With {.name = name, .arguments = arguments}}))
                           ' The id shows that nothing else (such as an answer to a notification) came first.
                           Assert.Equal(nextId, answer.GetProperty("id").GetInt32())
                           Dim result = answer.GetProperty("result")
                           ' A tool failure comes back as a normal result with isError set, so the
                           ' first content text is put into the assertion message.
                           Assert.False(result.GetProperty("isError").GetBoolean(), name & ": " & result.GetProperty("content")(0).GetProperty("text").GetString())
                           Return result.GetProperty("structuredContent")
                       End Function
        Try
            ' Keeps the counter in step with the literal id 1 in the initialize request.
            nextId += 1
            Dim initialized = send("{""jsonrpc"":""2.0"",""id"":1,""method"":""initialize"",""params"":{""protocolVersion"":""2025-06-18""}}")
            Assert.Equal("2025-06-18", initialized.GetProperty("result").GetProperty("protocolVersion").GetString())
            ' A malformed line must get the JSON-RPC parse-error code back instead of stopping the
            ' server. It carries no id, so nextId is left unchanged.
            Assert.Equal(-32700, send("{not json").GetProperty("error").GetProperty("code").GetInt32())
            ' A notification has no id and gets no answer, so it is written without reading a
            ' reply.
            server.StandardInput.WriteLine("{""jsonrpc"":""2.0"",""method"":""notifications/initialized""}")

            Assert.True(callTool("create_dossier", New With {.projectPath = projectPath, .productName = "MCP product",
                .medicineType = "generic", .registrationKind = "mutual-recognition", .referentCountryCode = "KZ"}).GetProperty("success").GetBoolean())
            ' The GUID read here is passed back to the edit tool and the reverse-validation tool.
            Dim guid = callTool("get_dossier_status", New With {.projectPath = projectPath}).GetProperty("properties").GetProperty("projectGuid").GetString()
            ' The batch first creates sequence 0 for KZ, then adds the PDF under the section whose
            ' code is 01000, and the result must report that it was persisted. read_dossier then
            ' counts exactly one file.
            Dim applied = callTool("apply_dossier_changes", New With {.projectPath = projectPath, .projectGuid = guid, .requestId = "mcp-1",
                .changes = New Object() {
                    New With {.kind = "create-sequence", .sequenceNumber = 0, .countryCode = "KZ"},
                    New With {.kind = "add", .parentNodeId = EditTestData.Section(projectPath, "01000"), .sourcePath = pdf, .sequenceNumber = 0, .countryCode = "KZ"}}})
            Assert.True(applied.GetProperty("persisted").GetBoolean())
            Assert.Equal(1, callTool("read_dossier", New With {.projectPath = projectPath, .filesOnly = True}).GetProperty("totalCount").GetInt32())
            Assert.True(callTool("validate_dossier", New With {.projectPath = projectPath}).GetProperty("valid").GetBoolean())
            ' The first export artifact is the zip that the next two tools inspect and compare
            ' against the project.
            Dim zipPath = callTool("export_dossier", New With {.projectPath = projectPath, .sequenceNumber = 0, .outputDirectory = outputDirectory,
                .outputName = "package.zip"}).GetProperty("artifacts")(0).GetProperty("path").GetString()
            Assert.True(callTool("inspect_dossier_package", New With {.sourcePath = zipPath}).GetProperty("valid").GetBoolean())
            Assert.True(callTool("reverse_validate_dossier", New With {.projectPath = projectPath, .projectGuid = guid, .sourcePath = zipPath}).GetProperty("matches").GetBoolean())

            ' Closing standard input is the stop signal: the server must end on its own within 60
            ' seconds with exit code 0.
            server.StandardInput.Close()
            Assert.True(server.WaitForExit(60000), "The server did not stop at the end of its input.")
            Assert.Equal(0, server.ExitCode)
        Catch ex As Exception When Not server.HasExited
            server.Kill(True)
            server.WaitForExit(10000)
            Throw New Exception(ex.Message & " (server error output: " & If(errors.Wait(5000), errors.Result, "") & ")", ex)
        Finally
            ' The kill in Finally covers any path that leaves the process alive, and the temp
            ' folder is deleted last.
            If Not server.HasExited Then server.Kill(True)
            server.Dispose()
            TestProjects.DeleteFolder(folder)
        End Try
    End Sub
End Class
