/*
 * Calls McpStdioHost.Handle directly with parsed JSON-RPC messages and a DossierToolDispatcher
 * rooted at the test output folder. Each response is serialized with the dispatcher's JsonOptions,
 * so assertions read the same JSON shape a client would receive. The tests cover protocol version
 * negotiation, tool schemas, refusal of a write tool, silence for notifications and the
 * unknown-method error.
 */
using System.Text.Json;
using LorvaRo.AutomationHost;

namespace Host.Tests;

public class McpStdioHostTests
{
    static JsonElement Handle(IDossierToolDispatcher dispatcher, string message)
    {
        // Handle returns null for notifications, so the notification check calls it directly
        // instead of through this helper.
        var response = McpStdioHost.Handle(JsonDocument.Parse(message).RootElement, dispatcher);
        return JsonSerializer.SerializeToElement(response, DossierToolDispatcher.JsonOptions);
    }

    [Fact]
    public void InitializeNegotiatesAndToolsListHasEightSchemas()
    {
        using var dispatcher = new DossierToolDispatcher(AppContext.BaseDirectory);
        var known = Handle(dispatcher, """{"jsonrpc":"2.0","id":1,"method":"initialize","params":{"protocolVersion":"2025-03-26"}}""");
        Assert.Equal("2025-03-26", known.GetProperty("result").GetProperty("protocolVersion").GetString());
        var unknown = Handle(dispatcher, """{"jsonrpc":"2.0","id":2,"method":"initialize","params":{"protocolVersion":"1999-01-01"}}""");
        // An unrecognised client version is not echoed back; the host answers with its own version
        // instead.
        Assert.Equal("2025-11-25", unknown.GetProperty("result").GetProperty("protocolVersion").GetString());

        var tools = Handle(dispatcher, """{"jsonrpc":"2.0","id":3,"method":"tools/list"}""").GetProperty("result").GetProperty("tools");
        Assert.Equal(8, tools.GetArrayLength());
        foreach (var tool in tools.EnumerateArray())
            Assert.Equal("object", tool.GetProperty("inputSchema").GetProperty("type").GetString());
        var reverse = tools.EnumerateArray().Single(tool => tool.GetProperty("name").GetString() == "reverse_validate_dossier");
        var nullable = reverse.GetProperty("inputSchema").GetProperty("properties").GetProperty("sourceSequenceNumber");
        // A nullable integer parameter appears as anyOf, with integer as the first branch.
        Assert.Equal("integer", nullable.GetProperty("anyOf")[0].GetProperty("type").GetString());
    }

    [Fact]
    public void WriteToolIsRefusedWithoutWritesAndNotificationsGetNoAnswer()
    {
        using var dispatcher = new DossierToolDispatcher(AppContext.BaseDirectory);
        var call = Handle(dispatcher, """{"jsonrpc":"2.0","id":4,"method":"tools/call","params":{"name":"create_dossier","arguments":{"path":"/tmp/none"}}}""");
        var result = call.GetProperty("result");
        // The refusal comes back as a tool result flagged isError, not as a JSON-RPC error.
        Assert.True(result.GetProperty("isError").GetBoolean());
        Assert.Contains("WRITES_DISABLED", result.GetProperty("content")[0].GetProperty("text").GetString());

        // A message without an id is a notification and gets no response at all.
        Assert.Null(McpStdioHost.Handle(JsonDocument.Parse("""{"jsonrpc":"2.0","method":"notifications/initialized"}""").RootElement, dispatcher));
        var unknown = Handle(dispatcher, """{"jsonrpc":"2.0","id":5,"method":"nope"}""");
        // -32601 is the JSON-RPC code for a method that does not exist.
        Assert.Equal(-32601, unknown.GetProperty("error").GetProperty("code").GetInt32());
    }
}
