/*
 * Runs the built bridge executable as a child process with redirected standard streams and a
 * controlled environment, checking config writing, host discovery, request forwarding over a named
 * pipe and argument errors. Each test gets its own temporary root, which the constructor creates
 * and Dispose deletes, and the environment variables point the bridge's data and config folders
 * into it. RunBridge starts draining the bridge's output before it writes input and closes it. The
 * pipe test plays the host side of a framing made of a four-byte length prefix followed by a UTF-8
 * JSON body.
 */
using System.Diagnostics;
using System.IO.Pipes;
using System.Text;
using System.Text.Json;

namespace Host.Tests;

public class BridgeTests : IDisposable
{
    /// <summary>
    /// A GUID in "N" format keeps each instance's folder distinct, so tests running in parallel
    /// never share files.
    /// </summary>
    readonly string root = Path.Combine(Path.GetTempPath(), "bridge-tests-" + Guid.NewGuid().ToString("N"));

    public BridgeTests() => Directory.CreateDirectory(root);

    public void Dispose() => Directory.Delete(root, true);

    [Fact]
    public void ConfigureChatGptKeepsTheRestOfTheFileAndIsIdempotent()
    {
        var codexHome = Path.Combine(root, "codex");
        var dataRoot = Path.Combine(root, "data");
        Directory.CreateDirectory(codexHome);
        var config = Path.Combine(codexHome, "config.toml");
        // The file mixes a comment, a top-level key and another server with a trailing comment; it
        // uses only "\n", so the updater keeps LF endings and the later exact-text checks hold.
        var kept = "# my settings\nmodel = \"o3\"\n\n[mcp_servers.other]\ncommand = \"other\" # keep\nargs = [\"x\"]\n";
        File.WriteAllText(config, kept);
        // Both variables are redirected under root, so the run reads and writes no real user
        // settings.
        var env = new Dictionary<string, string> { ["CODEX_HOME"] = codexHome, ["WELROMEX_ROAMING_DATA_ROOT"] = dataRoot };

        // On success the bridge prints one JSON object on stdout carrying Changed, BackupPath and
        // BridgePath.
        var (exitCode, output, _) = RunBridge(["--configure-chatgpt"], env);
        Assert.Equal(0, exitCode);
        using var first = JsonDocument.Parse(output);
        Assert.True(first.RootElement.GetProperty("Changed").GetBoolean());
        Assert.True(File.Exists(first.RootElement.GetProperty("BackupPath").GetString()));
        var bridge = first.RootElement.GetProperty("BridgePath").GetString()!;
        Assert.True(File.Exists(bridge));
        // On Unix the installed copy must have the owner execute bit, because the last step of
        // this test launches it directly.
        if (!OperatingSystem.IsWindows()) Assert.True(File.GetUnixFileMode(bridge).HasFlag(UnixFileMode.UserExecute));
        Assert.True(File.Exists(Path.Combine(dataRoot, "McpConnection", "EacdossierMcpBridge.NOTICES.txt")));
        var text = File.ReadAllText(config);
        // The original text must survive as an exact prefix, so the new entry is appended after it
        // and nothing before it is touched.
        Assert.StartsWith(kept, text);
        // JsonSerializer.Serialize yields a double-quoted path with backslashes escaped, the same
        // form a TOML basic string takes for such a path.
        Assert.Contains("[mcp_servers.selmeto]\ncommand = " + JsonSerializer.Serialize(bridge) + "\nargs = [\"--desktop\"]", text);

        (exitCode, output, _) = RunBridge(["--configure-chatgpt"], env);
        Assert.Equal(0, exitCode);
        using var second = JsonDocument.Parse(output);
        // A second run must report no change and leave the file byte for byte identical.
        Assert.False(second.RootElement.GetProperty("Changed").GetBoolean());
        Assert.Equal(text, File.ReadAllText(config));

        // The installed copy runs the selected version and passes the exit code through.
        (exitCode, _, var error) = RunBridge(["--bogus"], env, bridge);
        Assert.Equal(2, exitCode);
        Assert.Contains("Usage: EacdossierMcpBridge", error);
    }

    [Fact]
    public void DiscoveryFindsALiveHostAndRefusesAReusedProcessId()
    {
        using var self = Process.GetCurrentProcess();
        // StartTime is local time; converting it to UTC matches the round-trip format the
        // descriptor stores.
        var started = self.StartTime.ToUniversalTime();
        // Read from another process on Linux, the start time is a few milliseconds off.
        WriteDescriptor("live", self.Id, started.AddMilliseconds(3));
        // Same process id but a start time five minutes earlier stands for an id now held by
        // another process, so discovery must drop this descriptor while still tolerating the
        // three-millisecond drift.
        WriteDescriptor("reused", self.Id, started.AddMinutes(-5));

        var hosts = LocalHostDiscovery.ListHosts(root);
        Assert.Equal(["live"], hosts.Select(h => h.GetProperty("pipeName").GetString()));
        // With exactly one live host, ResolveDesktop returns its pipe name.
        Assert.Equal("live", LocalHostDiscovery.ResolveDesktop(root));
    }

    [Fact]
    public async Task ForwardsToolsListToTheHostPipeAndReportsAMissingWindow()
    {
        var pipeName = "bridge-test-" + Guid.NewGuid().ToString("N");
        using var server = new NamedPipeServerStream(pipeName, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
        var host = Task.Run(async () =>
        {
            // The timeout makes the test fail instead of hanging if the bridge never connects.
            await server.WaitForConnectionAsync().WaitAsync(TimeSpan.FromSeconds(30));
            var header = new byte[4];
            await server.ReadExactlyAsync(header);
            // The prefix is decoded with BitConverter in machine byte order, which works because
            // both ends run on the same machine.
            var request = new byte[BitConverter.ToInt32(header)];
            await server.ReadExactlyAsync(request);
            var reply = Encoding.UTF8.GetBytes("{\"Success\":true,\"Tools\":[{\"name\":\"get_dossier_status\",\"description\":\"Status\",\"inputSchema\":{\"type\":\"object\"}}]}");
            await server.WriteAsync(BitConverter.GetBytes(reply.Length));
            await server.WriteAsync(reply);
            await server.FlushAsync();
            // Returning the raw request lets the test check exactly what the bridge forwarded.
            return Encoding.UTF8.GetString(request);
        });
        // A blank line between messages is skipped, not read as the end of input.
        var requests = "{\"jsonrpc\":\"2.0\",\"id\":1,\"method\":\"initialize\",\"params\":{}}\n\n{\"jsonrpc\":\"2.0\",\"id\":2,\"method\":\"tools/list\"}\n";

        // Naming the pipe in the environment skips descriptor discovery and sends the bridge
        // straight to this server.
        var (exitCode, output, _) = RunBridge([], new() { ["EACDOSSIER_CODEX_PIPE_NAME"] = pipeName, ["WELROMEX_ROAMING_DATA_ROOT"] = root }, input: requests);
        Assert.Equal(0, exitCode);
        // Only tools/list reaches the host, and as a bare type object rather than the JSON-RPC
        // message; initialize is answered by the bridge itself.
        Assert.Equal("{\"type\":\"tools/list\"}", await host);
        var lines = output.Split('\n', StringSplitOptions.RemoveEmptyEntries);
        Assert.Contains("eacdossier-codex-bridge", lines[0]);
        using var tools = JsonDocument.Parse(lines[1]);
        Assert.Equal("get_dossier_status", tools.RootElement.GetProperty("result").GetProperty("tools")[0].GetProperty("name").GetString());

        (exitCode, output, _) = RunBridge(["--desktop"], new() { ["WELROMEX_ROAMING_DATA_ROOT"] = root }, input: requests);
        using var missing = JsonDocument.Parse(output.Split('\n', StringSplitOptions.RemoveEmptyEntries)[1]);
        Assert.Contains("Open a dossier", missing.RootElement.GetProperty("error").GetProperty("message").GetString());
    }

    [Fact]
    public void BadArgumentPrintsUsageWithExitCodeTwo()
    {
        var (exitCode, _, error) = RunBridge(["--project"], new() { ["WELROMEX_ROAMING_DATA_ROOT"] = root });
        Assert.Equal(2, exitCode);
        Assert.Contains("Usage: EacdossierMcpBridge", error);
    }

    /// <summary>
    /// Writes mcp-hosts/&lt;pipeName&gt;.json under root with the fields discovery checks: process
    /// id, start time and the external-connection flag.
    /// </summary>
    void WriteDescriptor(string pipeName, int processId, DateTime startedUtc)
    {
        Directory.CreateDirectory(Path.Combine(root, "mcp-hosts"));
        File.WriteAllText(Path.Combine(root, "mcp-hosts", pipeName + ".json"), JsonSerializer.Serialize(new
        {
            pipeName, processId, processStartedUtc = startedUtc.ToString("o"), projectPath = root, externalConnectionEnabled = true
        }));
    }

    static (int ExitCode, string Output, string Error) RunBridge(string[] args, Dictionary<string, string> environment, string? program = null, string input = "")
    {
        // Defaults to the bridge built next to the test assembly, with the .exe suffix on Windows.
        var start = new ProcessStartInfo(program ?? Path.Combine(AppContext.BaseDirectory, OperatingSystem.IsWindows() ? "EacdossierMcpBridge.exe" : "EacdossierMcpBridge"))
        {
            RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true, UseShellExecute = false
        };
        foreach (var argument in args) start.ArgumentList.Add(argument);
        foreach (var (name, value) in environment) start.Environment[name] = value;
        using var process = Process.Start(start)!;
        // Both streams are read before stdin is written, so a bridge filling an output pipe cannot
        // block while the test waits.
        var output = process.StandardOutput.ReadToEndAsync();
        var error = process.StandardError.ReadToEndAsync();
        process.StandardInput.Write(input);
        // Closing stdin gives the bridge end of input, which ends its read loop and lets it exit.
        process.StandardInput.Close();
        if (!process.WaitForExit(TimeSpan.FromSeconds(60)))
        {
            // Kill(true) also ends any child processes before the test fails with a timeout.
            process.Kill(true);
            throw new TimeoutException("The bridge did not exit.");
        }
        return (process.ExitCode, output.Result, error.Result);
    }
}
