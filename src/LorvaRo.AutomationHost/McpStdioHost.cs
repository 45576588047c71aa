/*
 * Runs the dispatcher as a line-delimited JSON-RPC 2.0 server over standard input and output. Each
 * non-empty input line is parsed as one message, Handle builds the reply, and any non-null reply
 * is written as a single line. Console.Out is redirected to standard error while the loop runs, so
 * stray console writes cannot corrupt the protocol stream. Handle answers initialize, ping,
 * tools/list and tools/call. Tool failures come back as tool results flagged isError, not as
 * JSON-RPC errors.
 */
using System.Text;
using System.Text.Json;

namespace LorvaRo.AutomationHost;

public static class McpStdioHost
{
    public static int Run(string assets, bool allowWrites)
    {
        // No byte order mark, and AutoFlush pushes each reply to the client as soon as it is
        // written.
        using var output = new StreamWriter(Console.OpenStandardOutput(), new UTF8Encoding(false)) { AutoFlush = true };
        var standardOutput = Console.Out;
        // Replies go only through the captured stream; the original writer is restored in finally.
        Console.SetOut(Console.Error);
        using var dispatcher = new DossierToolDispatcher(assets, allowWrites);
        try
        {
            string? line;
            // The loop ends when standard input is closed, and the host then exits with 0.
            while ((line = Console.ReadLine()) != null)
            {
                if (line.Length == 0) continue;
                object? response;
                try
                {
                    // The limit counts characters, not bytes; exceeding it is reported as a -32700
                    // parse error like malformed JSON.
                    if (line.Length > 4_000_000)
                        throw new JsonException("MCP request exceeds 4 MB.");
                    using var document = JsonDocument.Parse(line);
                    response = Handle(document.RootElement, dispatcher);
                }
                catch (JsonException ex)
                {
                    response = Error(-32700, ex.Message);
                }
                // Notifications and incoming responses yield null and get no reply.
                if (response is not null)
                    output.WriteLine(JsonSerializer.Serialize(response, DossierToolDispatcher.JsonOptions));
            }
            return 0;
        }
        finally
        {
            Console.SetOut(standardOutput);
        }
    }

    /// <summary>
    /// Validation runs in order: jsonrpc must be "2.0"; a message without method is accepted
    /// silently only if it has an id and a result or error; a method without an id is a
    /// notification and returns null. Example:
    /// {"jsonrpc":"2.0","method":"notifications/initialized"} produces no reply.
    /// </summary>
    public static object? Handle(JsonElement message, IDossierToolDispatcher dispatcher,
        CancellationToken cancellation = default)
    {
        if (message.ValueKind != JsonValueKind.Object ||
            !message.TryGetProperty("jsonrpc", out var version) ||
            version.ValueKind != JsonValueKind.String || version.GetString() != "2.0")
            return Error(-32600, "Invalid JSON-RPC request.");
        if (!message.TryGetProperty("method", out var methodElement))
        {
            return !message.TryGetProperty("id", out _)
                   || (!message.TryGetProperty("result", out _) && !message.TryGetProperty("error", out _))
                ? Error(-32600, "Invalid JSON-RPC message.")
                : null;
        }
        if (methodElement.ValueKind != JsonValueKind.String) return Error(-32600, "Invalid JSON-RPC method.");
        if (!message.TryGetProperty("id", out var identifier)) return null;
        if (identifier.ValueKind is not (JsonValueKind.String or JsonValueKind.Number or JsonValueKind.Null))
            return Error(-32600, "Invalid request ID.");
        // Cloned because Run disposes the parsed document before serializing the reply that
        // carries this id.
        var id = identifier.Clone();
        var method = methodElement.GetString()!;
        try
        {
            // initialize echoes the client's protocolVersion when the dispatcher lists it,
            // otherwise the last listed version; unknown methods fall through to null and a -32601
            // error.
            object? result = method switch
            {
                "initialize" => new
                {
                    protocolVersion = message.TryGetProperty("params", out var initialize) &&
                                      initialize.TryGetProperty("protocolVersion", out var requested) &&
                                      dispatcher.ProtocolVersions.Contains(requested.GetString()!)
                        ? requested.GetString()!
                        : dispatcher.ProtocolVersions[^1],
                    capabilities = new { tools = new { listChanged = false } },
                    serverInfo = new { name = dispatcher.ServerName, version = "1.0.0" },
                    instructions = dispatcher.Instructions
                },
                "ping" => new { },
                "tools/list" => new { tools = dispatcher.GetTools() },
                "tools/call" => CallTool(),
                _ => null
            };
            if (result is null)
                return new { jsonrpc = "2.0", id, error = new { code = -32601, message = $"Method not supported: {method}" } };
            return new { jsonrpc = "2.0", id, result };
            // Missing params, name or arguments throw here and are turned into a tool error result
            // below; the cancellation token is passed on but no progress sink is.
            object CallTool()
            {
                var parameters = message.GetProperty("params");
                var output = dispatcher.Execute(parameters.GetProperty("name").GetString()!,
                    parameters.GetProperty("arguments"), cancellation);
                return ToolResult(output, DossierToolDispatcher.IsFailure(output));
            }
        }
        catch (Exception ex)
        {
            // Any exception during tools/call, including refused writes and unknown tools, becomes
            // a normal response whose result has isError set and a TOOL_FAILED payload; exceptions
            // from other methods become -32602 errors.
            if (method == "tools/call")
                return new
                {
                    jsonrpc = "2.0", id,
                    result = ToolResult(JsonSerializer.SerializeToElement(new
                    {
                        success = false, error = new { code = "TOOL_FAILED", message = ex.Message }
                    }), true)
                };
            return new { jsonrpc = "2.0", id, error = new { code = -32602, message = ex.Message } };
        }
    }

    /// <summary>
    /// Used when the request id is unknown or invalid, so the id is sent as JSON null.
    /// </summary>
    public static object Error(int code, string message)
        => new { jsonrpc = "2.0", id = JsonSerializer.SerializeToElement<object?>(null), error = new { code, message } };

    /// <summary>
    /// The same JSON is given twice: as raw text content and as structuredContent.
    /// </summary>
    private static object ToolResult(JsonElement value, bool failed) => new
    {
        content = new[] { new { type = "text", text = value.GetRawText() } }, structuredContent = value, isError = failed
    };
}
