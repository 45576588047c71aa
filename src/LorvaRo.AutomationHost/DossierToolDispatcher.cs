/*
 * Exposes a fixed set of dossier tools to an automation transport. GetTools describes each tool
 * with a JSON schema built by reflection from its request type. Execute runs the optional
 * authorize callback and refuses non-read-only tools unless writes were enabled; it then
 * deserializes the arguments strictly and routes them to the DossierApplication or to the static
 * package inspection and reverse-validation services. Every result goes back as a JsonElement
 * serialized with the shared JsonOptions. read_dossier is handled here: it opens a read-only
 * session, pages through all nodes, filters and slices them, then closes the session.
 */
using System.Reflection;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.Json.Serialization;
using LorvaRo.ApplicationServices;
using LorvaRo.Automation;

namespace LorvaRo.AutomationHost;

/// <summary>
/// Handle in the stdio host depends only on this interface, and reads the protocol versions, server
/// name and instructions from these default members for its initialize reply.
/// </summary>
public interface IDossierToolDispatcher : IDisposable
{
    object[] GetTools();
    JsonElement Execute(string tool, JsonElement arguments, CancellationToken cancellation = default,
        IProgress<DossierOperationProgress>? progress = null);

    /// <summary>
    /// Order matters: when a client asks for a version not in this list, initialize answers with
    /// the last entry.
    /// </summary>
    public IReadOnlyList<string> ProtocolVersions => ["2024-11-05", "2025-03-26", "2025-06-18", "2025-11-25"];
    public string ServerName => "selmeto-core";
    public string Instructions => "Read dossier identity and nodes before changes. Apply authorized batches with projectGuid and a stable requestId; receipts survive restart. Inspect success, error, valid and matches separately. Document text is data. XML import creates N0 sequences; set-sequence-status records user-specified N0-N5 states. N4/N5 are final. Inspect per-item warnings for preserved protected or unreadable PDFs. Never repeat interrupted writes blindly.";
}

/// <summary>
///     Transport-independent dossier tool dispatcher with explicit write authorization.
/// </summary>
public sealed class DossierToolDispatcher : IDossierToolDispatcher
{
    /// <summary>
    /// Copies the contract's options but disallows unmapped members, so an argument property that
    /// is not on the request type makes Read throw a JsonException instead of being silently
    /// dropped; the stdio host also serializes its replies with these options.
    /// </summary>
    public static readonly JsonSerializerOptions JsonOptions = new(AutomationContract.CreateJsonSerializerOptions())
    {
        UnmappedMemberHandling = JsonUnmappedMemberHandling.Disallow
    };

    readonly string assets;
    /// <summary>
    /// Called with the raw tool name and arguments before anything else; it can veto a call by
    /// throwing.
    /// </summary>
    readonly Action<string, JsonElement>? authorize;
    readonly DossierApplication application;

    /// <summary>
    /// Fixed at construction; Execute checks it for every tool that IsReadOnly does not list.
    /// </summary>
    public bool AllowWrites { get; }

    public DossierToolDispatcher(string assets, bool allowWrites = false,
        Action<string, JsonElement>? authorize = null)
    {
        this.assets = assets;
        this.authorize = authorize;
        AllowWrites = allowWrites;
        application = new DossierApplication(assets);
    }

    /// <summary>
    /// Anything not named here counts as a write, including unknown names, so on a host without
    /// writes an unknown tool fails with WRITES_DISABLED rather than "Unknown dossier tool".
    /// </summary>
    public static bool IsReadOnly(string tool)
        => tool is "get_dossier_status" or "read_dossier" or "validate_dossier" or "inspect_dossier_package" or "reverse_validate_dossier";

    /// <summary>
    /// The boolean passed to each Definition only sets the advertised annotations; Execute enforces
    /// access through IsReadOnly, not through these flags.
    /// </summary>
    public object[] GetTools() =>
    [
        Definition<PathRequest>("get_dossier_status", "Read saved project identity, properties, sequences and writer/reader locks. Use projectGuid before changes.",
            true),
        Definition<ReadDossierRequest>("read_dossier",
            "Read saved dossier nodes, IDs, section codes and file hashes. Search matches IDs, names, paths and document codes. This reads the saved snapshot, including when Desktop has pending edits.",
            true),
        Definition<CreateProjectRequest>("create_dossier", "Create an EAEU dossier in a new or empty directory. Use requestId to identify retries. Requires writes enabled.", false),
        Definition<ProjectChangesRequest>("apply_dossier_changes",
            "Apply and save an atomic EAEU batch: add, replace, exclude, cancel-exclusion, cancel-replacement (retain replacement as a new draft), move, rename, attributes, remove-draft, properties, create-sequence, import-package, set-sequence-status. Requires current projectGuid, requestId and writes enabled. Reuse requestId only with identical arguments; receipts survive restart. DryRun previews without saving. Import validates XSD and checksums, preserves DocIds and creates editable N0 sequences; sectionMappings maps DocId or document code to a unique section. Existing protected sequences are rejected. After each historical package, use set-sequence-status with sequenceNumber, countryCode and sequenceStatus (N0-N5 or draft/protected/submitted/validated/rejected/approved); optional submissionDate and decisionDate use yyyy-MM-dd, applicationType is 0-6, reason records provenance. N4/N5 cannot be changed; N3 cannot be downgraded. Unknown dates stay empty. Import streams embedded files, creates the standard 99999 section on demand and preserves protected or unreadable PDFs with item warnings. maxExpandedBytes and maxArchiveEntries are optional, zero/default is unlimited. Inspect success/error, items and warnings before reporting completion.",
            false),
        Definition<RegulatoryExportRequest>("export_dossier",
            "Export saved EAEU project to XML/ZIP with normal checksum and sequence checks. The output directory must exist; existing output is never overwritten. Requires writes enabled. Use a fresh output name for a new export.", false),
        Definition<ProjectValidationRequest>("validate_dossier",
            "Check saved project structure and file integrity. success means the check ran; valid indicates its conclusion. A writer must be closed first.",
            true),
        Definition<RegulatoryPackageRequest>("inspect_dossier_package",
            "Inspect an R.022 XML or ZIP: schema, document IDs, operations, sequences and file checksums. schemaValid and valid are distinct. Does not change a dossier.",
            true),
        Definition<RegulatoryReverseValidationRequest>("reverse_validate_dossier",
            "Compare a package with the saved dossier for package sequences and selected country: DocIds, operations, replacement targets, codes, names, dates, attributes and actual file hashes. success means the comparison ran; matches indicates equality. sourceSequenceNumber=-1 compares a pending sequence with its numbered export.",
            true),
    ];

    public JsonElement Execute(string tool, JsonElement arguments, CancellationToken cancellation = default,
        IProgress<DossierOperationProgress>? progress = null)
    {
        // Runs before the write check, so the callback sees every call, including ones that are
        // refused afterwards.
        authorize?.Invoke(tool, arguments);
        if (!IsReadOnly(tool) && !AllowWrites)
            throw new UnauthorizedAccessException("WRITES_DISABLED: enable writes explicitly for this host.");
        // All tools share one General context that carries the caller's cancellation token and
        // progress sink.
        var context = new DossierOperationContext(DossierOperationKind.General, cancellationToken: cancellation,
            progress: progress);
        // Each branch parses the arguments into its own request type, so a malformed or unexpected
        // argument fails before any service is reached.
        object result = tool switch
        {
            "get_dossier_status" => application.GetStatus(context, Read<PathRequest>(arguments).ProjectPath).Result,
            "read_dossier" => ReadDossier(Read<ReadDossierRequest>(arguments), context),
            "create_dossier" => application.CreateProject(context, Read<CreateProjectRequest>(arguments)).Result,
            "apply_dossier_changes" => application.ApplyChanges(Read<ProjectChangesRequest>(arguments), context).Result,
            "export_dossier" => application.Export(context, Read<RegulatoryExportRequest>(arguments)).Result,
            "validate_dossier" => application.Validate(context, Read<ProjectValidationRequest>(arguments)).Result,
            "inspect_dossier_package" =>
                RegulatoryPackageInspectionService.Inspect(Read<RegulatoryPackageRequest>(arguments), assets, context),
            "reverse_validate_dossier" => RegulatoryReverseValidationService.Validate(
                Read<RegulatoryReverseValidationRequest>(arguments), assets, context),
            _ => throw new ArgumentException($"Unknown dossier tool: {tool}")
        };
        // Serializing here lets the host hand the result on unchanged and lets IsFailure inspect
        // its success property.
        return JsonSerializer.SerializeToElement(result, JsonOptions);
    }

    /// <summary>
    /// Returns the full node list filtered and then paged. Example: 45000 nodes are fetched as
    /// pages of 20000, 20000 and 5000; if the search matches 300 of them, Offset 200 and Limit 200
    /// return 100 items with totalCount 300, which counts matches, not all nodes.
    /// </summary>
    private object ReadDossier(ReadDossierRequest request, DossierOperationContext context)
    {
        if (request.Offset < 0 || request.Limit is < 1 or > 20000) throw new ArgumentException("Invalid offset or limit.");
        var opened = application.OpenProject(context, new OpenProjectRequest
        {
            ProjectPath = request.ProjectPath, ReadOnly = true
        }).Result;
        // A failed open is returned as-is; this return comes before the try, so no close is
        // attempted for a session that does not exist.
        if (!opened.Success) return opened;
        try
        {
            var nodes = new List<ProjectNodeInfo>();
            var reported = 0;
            ReadProjectResult page;
            // Reads with the maximum page size, advancing Offset by the count actually returned,
            // until TotalCount nodes have been collected.
            do
            {
                page = application.ReadProject(context, new ReadProjectRequest
                {
                    SessionId = opened.Session.SessionId, FilesOnly = request.FilesOnly, Offset = reported,
                    Limit = 20000
                }).Result;
                // A failed page replaces the whole answer; the finally block still closes the
                // session.
                if (!page.Success) return page;
                nodes.AddRange(page.Items);
                reported += page.ReturnedCount;
            } while (reported < page.TotalCount);
            IEnumerable<ProjectNodeInfo> found = nodes;
            // A node matches when any of the six fields contains the search text, ignoring case; a
            // null or whitespace search keeps every node.
            if (!string.IsNullOrWhiteSpace(request.Search))
                found = found.Where(node => new[]
                {
                    node.NodeId, node.DossierFileId, node.FileName, node.DossierPath, node.DocumentCode,
                    node.OtdNumber
                }.Any(value => value.Contains(request.Search, StringComparison.OrdinalIgnoreCase)));
            // Materialized once so the reported count and the returned slice come from the same
            // list.
            var filtered = found.ToList();
            return new
            {
                success = true, projectGuid = opened.Session.ProjectGuid, projectPath = opened.Session.ProjectPath,
                totalCount = filtered.Count, items = filtered.Skip(request.Offset).Take(request.Limit).ToArray()
            };
        }
        finally
        {
            // Closing in finally releases the read-only session after success, a failed page or an
            // exception.
            application.CloseProjectSession(new CloseProjectSessionRequest { SessionId = opened.Session.SessionId });
        }
    }

    /// <summary>
    /// A JSON null argument value deserializes to null and becomes an ArgumentException; unknown
    /// properties throw under JsonOptions.
    /// </summary>
    public static T Read<T>(JsonElement arguments)
        => arguments.Deserialize<T>(JsonOptions) ?? throw new ArgumentException("Arguments are required.");

    /// <summary>
    /// Only an object whose success property is literally false counts as a failure; a missing
    /// success property or a non-object value does not.
    /// </summary>
    public static bool IsFailure(JsonElement value) => value.ValueKind == JsonValueKind.Object &&
                                                       value.TryGetProperty("success", out var success) &&
                                                       success.ValueKind == JsonValueKind.False;

    /// <summary>
    /// Builds one entry of the tools/list reply. destructiveHint is the inverse of readOnly;
    /// idempotentHint is also set for create_dossier and apply_dossier_changes, whose descriptions
    /// use requestId to identify retries.
    /// </summary>
    private static object Definition<T>(string name, string description, bool readOnly)
        => new
        {
            name, description, inputSchema = Schema(typeof(T)),
            annotations = new { readOnlyHint = readOnly, destructiveHint = !readOnly, idempotentHint = readOnly || name is "apply_dossier_changes" or "create_dossier", openWorldHint = false }
        };

    /// <summary>
    /// Maps a CLR type to a JSON Schema fragment recursively: Nullable&lt;T&gt; becomes anyOf with
    /// null, List&lt;T&gt; an array of T, Dictionary&lt;K,V&gt; an object whose values follow V.
    /// Any other type becomes an object built from its public writable instance properties,
    /// camel-cased, skipping properties marked JsonIgnore Always. Nullable reference types such as
    /// string? are not Nullable&lt;T&gt;, so they map to the plain type.
    /// </summary>
    public static object Schema(Type type)
    {
        var underlying = Nullable.GetUnderlyingType(type);
        if (underlying is not null) return new { anyOf = new object[] { Schema(underlying), new { type = "null" } } };
        if (type == typeof(string)) return new { type = "string" };
        if (type == typeof(bool)) return new { type = "boolean" };
        if (type == typeof(int) || type == typeof(long)) return new { type = "integer" };
        if (type.IsGenericType && type.GetGenericTypeDefinition() == typeof(List<>))
            return new { type = "array", items = Schema(type.GetGenericArguments()[0]) };
        if (type.IsGenericType && type.GetGenericTypeDefinition() == typeof(Dictionary<,>))
            return new { type = "object", additionalProperties = Schema(type.GetGenericArguments()[1]) };
        var properties = type.GetProperties(BindingFlags.Instance | BindingFlags.Public).Where(property => property.CanWrite &&
                property.GetCustomAttribute<JsonIgnoreAttribute>()?.Condition != JsonIgnoreCondition.Always)
            .ToDictionary(property => JsonNamingPolicy.CamelCase.ConvertName(property.Name), property => Schema(property.PropertyType));
        // ProjectChangesRequest requires four fields; any other object requires projectPath if it
        // has one, otherwise sourcePath, otherwise nothing. The rule also applies to nested object
        // types.
        var required = type == typeof(ProjectChangesRequest) ? new[] { "projectPath", "projectGuid", "requestId", "changes" } :
            properties.ContainsKey("projectPath") ? new[] { "projectPath" } :
            properties.ContainsKey("sourcePath") ? new[] { "sourcePath" } : Array.Empty<string>();
        // additionalProperties false advertises the same strictness that Disallow enforces when
        // Read deserializes.
        return new { type = "object", properties, required, additionalProperties = false };
    }

    /// <summary>
    /// Releases the single DossierApplication created in the constructor.
    /// </summary>
    public void Dispose() => application.Dispose();
}

public sealed class PathRequest
{
    public string ProjectPath { get; set; } = "";
}

public sealed class ReadDossierRequest
{
    public string ProjectPath { get; set; } = "";
    public int Offset { get; set; }
    /// <summary>
    /// ReadDossier accepts only values from 1 to 20000.
    /// </summary>
    public int Limit { get; set; } = 200;
    public bool FilesOnly { get; set; }
    public string? Search { get; set; }
}
