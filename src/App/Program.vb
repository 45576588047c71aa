' Dispatches a command-line invocation to one handler, chosen by the first argument. Each handler
' parses the remaining tokens with ParseOptions into a case-insensitive dictionary. It then builds
' a request for either the shared DossierApplicationInstance or a DossierToolDispatcher, and
' writes the result as one JSON line: standard output on success, standard error on failure.
' Argument problems are raised as CliArgumentException and converted in Main into a JSON error
' with exit code 2. Any other exception becomes UNEXPECTED_ERROR with exit code 4, and application
' outcomes map to 0, 2, 3 or 4 through GetExitCode.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports LorvaRo
Imports LorvaRo.ApplicationServices
Imports LorvaRo.Automation

Public Module Program
    ''' <summary>
    ''' Carries a machine-readable error code alongside the message. It is thrown by the parsing
    ''' helpers and handlers and caught only in Main, where WriteCliError reports it with its
    ''' default exit code of 2.
    ''' </summary>
    Private NotInheritable Class CliArgumentException
        Inherits Exception

        Public Sub New(code As String, message As String)
            MyBase.New(message)
            Me.Code = code
        End Sub

        Public ReadOnly Property Code As String
    End Class

    ''' <summary>
    ''' One options instance from the automation contract, reused by every WriteJson call so all
    ''' output follows the same serialization settings.
    ''' </summary>
    Private ReadOnly JsonOptions As JsonSerializerOptions = AutomationContract.CreateJsonSerializerOptions()
    ''' <summary>
    ''' A single application instance rooted at the executable's directory, shared by the status,
    ''' capabilities, create-project, validate, export and close handlers.
    ''' </summary>
    Private ReadOnly DossierApplicationInstance As IDossierApplication = New DossierApplication(AppContext.BaseDirectory)

    <STAThread>
    Public Function Main(args As String()) As Integer
        ' UTF-8 without a byte-order mark, so the first line of JSON output does not start with a
        ' BOM that strict parsers would reject.
        Console.OutputEncoding = New UTF8Encoding(False)
        ' Set before any dispatch, so every handler and the MCP host run with the headless flag
        ' already in place.
        AutomationExecutionContext.IsHeadless = True
        ' Running with no arguments prints the help text and counts as success rather than an
        ' error.
        If args Is Nothing OrElse args.Length = 0 Then
            WriteHelp()
            Return 0
        End If

        Const OperationalFailureExitCode As Integer = 4
        Const SuccessExitCode As Integer = 0
        ' The command is trimmed and lowercased, so " Status" matches "status". The
        ' unknown-command message still echoes the raw first argument.
        Dim command = args(0).Trim().ToLowerInvariant()
        Try
            Select Case command
                Case "help", "--help", "-h"
                    WriteHelp()
                    Return SuccessExitCode
                Case "version", "--version"
                    ' Every handler receives only the tokens after the command name.
                    Return RunVersion(args.Skip(1).ToArray())
                Case "capabilities"
                    Return RunCapabilities(args.Skip(1).ToArray())
                Case "status"
                    Return RunStatus(args.Skip(1).ToArray())
                Case "create-project"
                    Return RunCreateProject(args.Skip(1).ToArray())
                Case "validate"
                    Return RunValidate(args.Skip(1).ToArray())
                Case "export"
                    Return RunExport(args.Skip(1).ToArray())
                Case "close"
                    Return RunClose(args.Skip(1).ToArray())
                Case "mcp"
                    ' The mcp command has no value options and only the --allow-writes switch, so
                    ' any other token except --json fails with UNKNOWN_OPTION before the host
                    ' starts.
                    Dim mcpOptions = ParseOptions(args.Skip(1).ToArray(),
                                                  New HashSet(Of String)(StringComparer.OrdinalIgnoreCase),
                                                  New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"--allow-writes"})
                    Return AutomationHost.McpStdioHost.Run(AppContext.BaseDirectory, mcpOptions.ContainsKey("--allow-writes"))
                ' These four commands share one path that reads a JSON request file and forwards
                ' it to a named tool instead of to the application instance.
                Case "read-project", "apply-changes", "inspect-package", "reverse-validate"
                    Return RunToolCommand(command, args.Skip(1).ToArray())
                Case Else
                    Return WriteCliError("UNKNOWN_COMMAND", "Unknown command: " & args(0))
            End Select
        Catch ex As CliArgumentException
            Return WriteCliError(ex.Code, ex.Message)
        Catch ex As Exception
            ' Anything else, such as an unreadable input file or malformed JSON, is reported with
            ' a generic message, the exception text in details, and exit code 4.
            Return WriteCliError("UNEXPECTED_ERROR", "The CLI command failed unexpectedly.", ex.Message, OperationalFailureExitCode)
        End Try
    End Function

    Private Function RunVersion(args As String()) As Integer
        ' Parsing against empty sets still rejects every token other than --json, so "version
        ' --foo" fails with UNKNOWN_OPTION.
        ParseOptions(args, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
        ' Version can be Nothing, and the null-conditional then leaves applicationVersion as
        ' Nothing, which is passed on to Load unchanged.
        Dim applicationVersion = GetType(DossierApplication).Assembly.GetName().Version?.ToString()
        Dim buildIdentity = ProductBuildIdentity.Load(AppContext.BaseDirectory, applicationVersion, "CLI")
        ' Always written to standard output and always exits 0 once the build identity has loaded.
        WriteJson(New With {
            .success = True,
            .command = "version",
            .apiVersion = "1",
            .cliVersion = GetType(Program).Assembly.GetName().Version?.ToString(),
            .applicationVersion = applicationVersion,
            .productEdition = buildIdentity.ProductEdition,
            .buildId = buildIdentity.BuildId,
            .buildCommit = buildIdentity.BuildCommit,
            .sourceModified = buildIdentity.SourceModified,
            .licensePolicy = "pilot-commands-not-profile-bound"
        }, False)
        Return 0
    End Function

    Private Function RunToolCommand(command As String, args As String()) As Integer
        ' --input is the only option accepted here, and RequireOption rejects it when it is absent
        ' or blank.
        Dim options = ParseOptions(args, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"--input"})
        Dim inputPath = RequireOption(options, "--input")
        ' Translates CLI command names into tool names. Main routes only these four keys here, so
        ' the lookup in Execute cannot miss.
        Dim tools = New Dictionary(Of String, String) From {
            {"read-project", "read_dossier"},
            {"apply-changes", "apply_dossier_changes"},
            {"inspect-package", "inspect_dossier_package"},
            {"reverse-validate", "reverse_validate_dossier"}
        }

        ' The whole file is read and parsed before any tool runs. A missing file or invalid JSON
        ' throws an ordinary exception, which Main reports as exit code 4.
        Using arguments = JsonDocument.Parse(File.ReadAllText(inputPath))
            Using dispatcher As New AutomationHost.DossierToolDispatcher(AppContext.BaseDirectory, True, Nothing)
                Dim response = dispatcher.Execute(tools(command), arguments.RootElement, CancellationToken.None, Nothing)
                ' One failure check drives both the output stream and the exit code. Failures
                ' always map to 4 here, unlike the outcome-based handlers, which can also return 2
                ' or 3.
                Dim isFailure = AutomationHost.DossierToolDispatcher.IsFailure(response)
                WriteJson(response, isFailure)
                Return If(isFailure, 4, 0)
            End Using
        End Using
    End Function

    Private Function RunStatus(args As String()) As Integer
        Dim options = ParseOptions(args, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"--path"})
        Dim projectPath = RequireOption(options, "--path")
        ' The stream is chosen from result.Success while the exit code comes from
        ' invocation.Outcome, so the two are derived from separate fields.
        Dim invocation = DossierApplicationInstance.GetStatus(projectPath)
        Dim result = invocation.Result
        WriteJson(result, Not result.Success)
        Return GetExitCode(invocation.Outcome)
    End Function

    Private Function RunCapabilities(args As String()) As Integer
        ParseOptions(args, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
        Dim invocation = DossierApplicationInstance.GetCapabilities()
        Dim result = invocation.Result
        WriteJson(result, Not result.Success)
        Return GetExitCode(invocation.Outcome)
    End Function

    Private Function RunCreateProject(args As String()) As Integer
        ' Only --path is required. The template defaults to "current", and every other field
        ' defaults to an empty string, leaving interpretation of blanks to CreateProject.
        Dim options = ParseOptions(args, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "--path", "--template", "--request-id", "--registration-kind", "--medicine-type",
            "--product-name", "--inn", "--dosage", "--dosage-form", "--marketing-authorization-holder",
            "--referent-country"})
        Dim request = New Automation.CreateProjectRequest With {
            .ProjectPath = RequireOption(options, "--path"),
            .Template = GetOption(options, "--template", "current"),
            .RequestId = GetOption(options, "--request-id", String.Empty),
            .RegistrationKind = GetOption(options, "--registration-kind", String.Empty),
            .MedicineType = GetOption(options, "--medicine-type", String.Empty),
            .ProductName = GetOption(options, "--product-name", String.Empty),
            .InternationalNonproprietaryName = GetOption(options, "--inn", String.Empty),
            .Dosage = GetOption(options, "--dosage", String.Empty),
            .DosageForm = GetOption(options, "--dosage-form", String.Empty),
            .MarketingAuthorizationHolder = GetOption(options, "--marketing-authorization-holder", String.Empty),
            .ReferentCountryCode = GetOption(options, "--referent-country", String.Empty)
        }
        Dim invocation = DossierApplicationInstance.CreateProject(request)
        Dim result = invocation.Result
        WriteJson(result, Not result.Success)
        Return GetExitCode(invocation.Outcome)
    End Function

    Private Function RunValidate(args As String()) As Integer
        ' The switch inverts into CheckFileHashes, so hashes are checked unless --skip-file-hashes
        ' is given.
        Dim options = ParseOptions(args,
                                   New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"--path", "--request-id"},
                                   New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"--skip-file-hashes"})
        Dim request = New Automation.ProjectValidationRequest With {
            .ProjectPath = RequireOption(options, "--path"),
            .RequestId = GetOption(options, "--request-id", String.Empty),
            .CheckFileHashes = Not options.ContainsKey("--skip-file-hashes")
        }
        Dim invocation = DossierApplicationInstance.Validate(request)
        Dim result = invocation.Result
        WriteJson(result, Not result.Success)
        Return GetExitCode(invocation.Outcome)
    End Function

    Private Function RunExport(args As String()) As Integer
        ' Hyphen and underscore spellings are both accepted. Because they are distinct dictionary
        ' keys, both could be stored at once, and GetAliasedOption rejects that combination.
        Dim options = ParseOptions(args,
                                   New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                                       "--path", "--kind", "--sequence", "--country", "--output-dir", "--output_dir",
                                       "--output-name", "--output_name", "--temporary-dir", "--temporary_dir",
                                       "--application-type", "--application_type", "--xml-version", "--xml_version",
                                       "--hash-algorithm", "--hash_algorithm", "--edoc-id", "--edoc_id", "--request-id"},
                                   New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                                       "--allow-output-inside-project", "--publish-directly"})
        ' Kind defaults to regulatory-zip and is normalised, so "Regulatory-Zip" passes. It is
        ' checked before --path, so a bad kind is reported even when the path is also missing.
        Dim kind = GetOption(options, "--kind", "regulatory-zip").Trim().ToLowerInvariant()
        If kind <> "regulatory-zip" Then
            Throw New CliArgumentException("UNSUPPORTED_EXPORT_KIND", "Only --kind regulatory-zip is supported in this CLI version.")
        End If
        ' The initializer evaluates top to bottom, so the first failing requirement in the order
        ' path, sequence, output directory decides the error. Sequence is only checked to be an
        ' integer, and XML version and hash algorithm default to "1.0.0" and "MD5".
        Dim request = New Automation.RegulatoryExportRequest With {
            .ProjectPath = RequireOption(options, "--path"),
            .RequestId = GetOption(options, "--request-id", String.Empty),
            .SequenceNumber = RequireIntegerOption(options, "--sequence"),
            .CountryCode = GetOption(options, "--country", String.Empty),
            .OutputDirectory = RequireAliasedOption(options, "--output-dir", "--output_dir"),
            .OutputName = GetAliasedOption(options, "--output-name", "--output_name", String.Empty),
            .TemporaryDirectory = GetAliasedOption(options, "--temporary-dir", "--temporary_dir", String.Empty),
            .AllowOutputInsideProject = options.ContainsKey("--allow-output-inside-project"),
            .PublishDirectly = options.ContainsKey("--publish-directly"),
            .ApplicationType = GetAliasedOption(options, "--application-type", "--application_type", String.Empty),
            .XmlVersion = GetAliasedOption(options, "--xml-version", "--xml_version", "1.0.0"),
            .HashAlgorithm = GetAliasedOption(options, "--hash-algorithm", "--hash_algorithm", "MD5"),
            .EDocId = GetAliasedOption(options, "--edoc-id", "--edoc_id", String.Empty)
        }
        Dim invocation = DossierApplicationInstance.Export(request)
        Dim result = invocation.Result
        WriteJson(result, Not result.Success)
        Return GetExitCode(invocation.Outcome)
    End Function

    Private Function RunClose(args As String()) As Integer
        Dim options = ParseOptions(args,
                                   New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"--path", "--timeout", "--scope"},
                                   New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"--save", "--discard"})
        Dim save = options.ContainsKey("--save")
        Dim discard = options.ContainsKey("--discard")
        ' Equality catches both invalid cases: neither switch given (False = False) and both given
        ' (True = True).
        If save = discard Then
            Throw New CliArgumentException("CLOSE_MODE_REQUIRED", "Specify exactly one close mode: --save or --discard.")
        End If
        Dim timeoutSeconds = 120
        ' The default string "120" is parsed when --timeout is absent. NumberStyles.Integer allows
        ' a leading sign, and ParseOptions blocks only values starting with "--", so "--timeout
        ' -5" reaches the request as -5.
        If Not Integer.TryParse(GetOption(options, "--timeout", "120"), NumberStyles.Integer, CultureInfo.InvariantCulture, timeoutSeconds) Then
            Throw New CliArgumentException("INVALID_OPTION_VALUE", "Option requires an integer value: --timeout")
        End If
        ' The mode and timeout are validated before --path, so a missing path is reported only
        ' after those checks pass.
        Dim request = New Automation.CloseProjectRequest With {
            .ProjectPath = RequireOption(options, "--path"),
            .Save = save,
            .TimeoutSeconds = timeoutSeconds,
            .Scope = GetOption(options, "--scope", "writer")
        }
        Dim invocation = DossierApplicationInstance.CloseProject(request)
        Dim result = invocation.Result
        WriteJson(result, Not result.Success)
        Return GetExitCode(invocation.Outcome)
    End Function

    ''' <summary>
    ''' Any outcome other than the three listed maps to 4, matching the "operational failure" code
    ''' in the help text.
    ''' </summary>
    Private Function GetExitCode(outcome As DossierApplicationOutcome) As Integer
        Select Case outcome
            Case DossierApplicationOutcome.Success
                Return 0
            Case DossierApplicationOutcome.InvalidArguments
                Return 2
            Case DossierApplicationOutcome.Conflict
                Return 3
            Case Else
                Return 4
        End Select
    End Function

    ''' <summary>
    ''' Walks the tokens left to right, and --json is skipped wherever it appears because output is
    ''' always JSON. Switches are checked before value options. Both the sets and the result
    ''' dictionary ignore case, so "--Path a --path b" fails with DUPLICATE_OPTION, and lookups by
    ''' the lowercase name find a key stored as typed.
    ''' </summary>
    Private Function ParseOptions(args As String(),
                                  supportedValueOptions As HashSet(Of String),
                                  Optional supportedSwitchOptions As HashSet(Of String) = Nothing) As Dictionary(Of String, String)
        Dim options = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For index = 0 To args.Length - 1
            Dim name = args(index)
            If String.Equals(name, "--json", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If
            ' A switch is stored as "true", so callers test only for its presence with
            ' ContainsKey.
            If supportedSwitchOptions IsNot Nothing AndAlso supportedSwitchOptions.Contains(name) Then
                If options.ContainsKey(name) Then
                    Throw New CliArgumentException("DUPLICATE_OPTION", "Option was specified more than once: " & name)
                End If
                options.Add(name, "true")
                Continue For
            End If
            If Not supportedValueOptions.Contains(name) Then
                Throw New CliArgumentException("UNKNOWN_OPTION", "Unknown option: " & name)
            End If
            If options.ContainsKey(name) Then
                Throw New CliArgumentException("DUPLICATE_OPTION", "Option was specified more than once: " & name)
            End If
            ' The value must exist and must not start with "--". So "--path --json" fails with
            ' MISSING_OPTION_VALUE, while single-dash values such as "-1" are accepted.
            If index + 1 >= args.Length OrElse args(index + 1).StartsWith("--", StringComparison.Ordinal) Then
                Throw New CliArgumentException("MISSING_OPTION_VALUE", "Option requires a value: " & name)
            End If
            options.Add(name, args(index + 1))
            ' Skips the consumed value; Next then adds one more. For {"--path", "p", "--json"},
            ' index 0 reads "p", becomes 1, and the loop resumes at 2.
            index += 1
        Next
        Return options
    End Function

    ''' <summary>
    ''' A present but whitespace-only value counts as missing, so "--path ' '" fails the same way as
    ''' omitting it.
    ''' </summary>
    Private Function RequireOption(options As Dictionary(Of String, String), name As String) As String
        Dim value As String = Nothing
        If Not options.TryGetValue(name, value) OrElse String.IsNullOrWhiteSpace(value) Then
            Throw New CliArgumentException("MISSING_REQUIRED_OPTION", "Required option is missing: " & name)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Unlike RequireOption, a present value is returned as given, even if blank. The default
    ''' applies only when the option is absent.
    ''' </summary>
    Private Function GetOption(options As Dictionary(Of String, String), name As String, defaultValue As String) As String
        Dim value As String = Nothing
        Return If(options.TryGetValue(name, value), value, defaultValue)
    End Function

    ''' <summary>
    ''' Used only for --sequence. A blank value fails as missing, and a non-integer such as "3.0"
    ''' fails as INVALID_OPTION_VALUE.
    ''' </summary>
    Private Function RequireIntegerOption(options As Dictionary(Of String, String), name As String) As Integer
        Dim value = RequireOption(options, name)
        Dim result = 0
        If Not Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
            Throw New CliArgumentException("INVALID_OPTION_VALUE", "Option requires an integer value: " & name)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Passing Nothing as the default makes an absent option look blank, so both cases raise the
    ''' same error, which names the primary spelling.
    ''' </summary>
    Private Function RequireAliasedOption(options As Dictionary(Of String, String), primaryName As String, aliasName As String) As String
        Dim value = GetAliasedOption(options, primaryName, aliasName, Nothing)
        If String.IsNullOrWhiteSpace(value) Then
            Throw New CliArgumentException("MISSING_REQUIRED_OPTION", "Required option is missing: " & primaryName)
        End If
        Return value
    End Function

    Private Function GetAliasedOption(options As Dictionary(Of String, String),
                                      primaryName As String,
                                      aliasName As String,
                                      defaultValue As String) As String
        Dim hasPrimary = options.ContainsKey(primaryName)
        Dim hasAlias = options.ContainsKey(aliasName)
        ' Giving both spellings is an error even if their values agree. Otherwise the primary
        ' spelling wins, then the alias, then the default.
        If hasPrimary AndAlso hasAlias Then
            Throw New CliArgumentException("DUPLICATE_OPTION", "Use only one spelling of option: " & primaryName)
        End If
        If hasPrimary Then
            Return options(primaryName)
        End If
        If hasAlias Then
            Return options(aliasName)
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Uses "cli" as the command so parsing failures can be told apart from handler results, and
    ''' always writes to standard error. The exit code defaults to 2 unless a caller passes another,
    ''' as Main does with 4.
    ''' </summary>
    Private Function WriteCliError(code As String,
                                   message As String,
                                   Optional details As String = Nothing,
                                   Optional exitCode As Integer = 2) As Integer
        WriteJson(New With {
            .success = False,
            .command = "cli",
            .[error] = New Automation.AutomationError With {
                .Code = code,
                .Message = message,
                .Details = details
            }
        }, True)
        Return exitCode
    End Function

    ''' <summary>
    ''' Each call writes the serialized payload as a single line, to standard error when isError is
    ''' set and to standard output otherwise.
    ''' </summary>
    Private Sub WriteJson(payload As Object, isError As Boolean)
        Dim json = JsonSerializer.Serialize(payload, JsonOptions)
        If isError Then
            Console.Error.WriteLine(json)
        Else
            Console.Out.WriteLine(json)
        End If
    End Sub

    ''' <summary>
    ''' Plain text on standard output, the only output that is not JSON. It is used both for
    ''' explicit help and for a run with no arguments.
    ''' </summary>
    Private Sub WriteHelp()
        Console.Out.WriteLine(
            "LorvaRo CLI" & Environment.NewLine & Environment.NewLine &
            "Commands:" & Environment.NewLine &
            "  mcp [--allow-writes]  (standalone STDIO MCP; no Desktop required)" & Environment.NewLine &
            "  read-project|apply-changes|inspect-package|reverse-validate --input <request.json>" & Environment.NewLine &
            "  version [--json]" & Environment.NewLine &
            "  capabilities [--json]" & Environment.NewLine &
            "  status --path <project-folder> [--json]" & Environment.NewLine &
            "  create-project --path <project-folder> [--template current] [--request-id <id>]" & Environment.NewLine &
            "         [--registration-kind mutual-recognition|decentralized] [--medicine-type <0..9|name>]" & Environment.NewLine &
            "         [--product-name <text>] [--inn <text>] [--dosage <text>] [--dosage-form <text>]" & Environment.NewLine &
            "         [--marketing-authorization-holder <text>] [--referent-country <XX>] [--json]" & Environment.NewLine &
            "  validate --path <project-folder> [--request-id <id>] [--skip-file-hashes] [--json]" & Environment.NewLine &
            "  export --path <project-folder> --kind regulatory-zip --sequence <0..9999> [--country <XX>]" & Environment.NewLine &
            "         --output-dir <folder> [--output-name <name.zip>] [--application-type <type>]" & Environment.NewLine &
            "         [--temporary-dir <folder>] [--allow-output-inside-project] [--publish-directly]" & Environment.NewLine &
            "         [--xml-version 1.0.0|1.1.0] [--hash-algorithm MD5|SHA-1|SHA-256] [--edoc-id <guid>]" & Environment.NewLine &
            "         [--request-id <id>] [--json]" & Environment.NewLine &
            "  close --path <project-folder> (--save|--discard) [--timeout 120] [--scope writer|readers|all] [--json]" & Environment.NewLine &
            Environment.NewLine &
            "Medicine types: original, generic, hybrid, biosimilar, vaccines, homeopathic," & Environment.NewLine &
            "                homeopathic-simplified, herbal, herbal-simplified, well-established." & Environment.NewLine &
            "When --country is omitted, export uses the project referent country. --publish-directly avoids" & Environment.NewLine &
            "destination-side rename for object-storage mounts but exposes a partial file until success." & Environment.NewLine &
            "Close uses local same-user Desktop control channels and never terminates a process forcibly." & Environment.NewLine &
            Environment.NewLine &
            "Operational commands emit one UTF-8 JSON object. Exit codes: 0 success, 2 arguments, 3 conflict, 4 operational failure.")
    End Sub
End Module
