/*
 * Finds running desktop instances that registered themselves as JSON descriptors under mcp-hosts
 * in the data root. ListHosts keeps only descriptors whose process ID and start time still match a
 * live process and that name a pipe. SelectDesktop records one chosen window in
 * mcp-selected-host.json. ResolveDesktop narrows the externally enabled live hosts to that choice,
 * or else requires exactly one, and returns its pipe name. Resolve instead matches live hosts by
 * project path and returns null when none is live.
 */
using System.Diagnostics;
using System.Text.Json;

public static class LocalHostDiscovery
{
    /// <summary>
    /// A non-empty WELROMEX_ROAMING_DATA_ROOT overrides the default under the roaming application
    /// data folder; relative values resolve against the working directory.
    /// </summary>
    internal static string DataRoot=>Environment.GetEnvironmentVariable("WELROMEX_ROAMING_DATA_ROOT") is {Length:>0}v?Path.GetFullPath(v):Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),"LanbeVelRussia","LorvaRo");
// A data root can contain descriptors from current and terminated process instances.
// GetProcessById is the only liveness authority; descriptors are never treated as authority
// merely because their JSON still exists.
public static List<JsonElement> ListHosts(string? dataRoot=null)
{
    // A missing registry folder means there are no hosts, not an error.
    var result=new List<JsonElement>();var registry=Path.Combine(dataRoot??DataRoot,"mcp-hosts");if(!Directory.Exists(registry))return result;
    foreach(var file in Directory.EnumerateFiles(registry,"*.json"))
    {
        try
        {
            using var document=JsonDocument.Parse(File.ReadAllText(file));var host=document.RootElement;
            // GetProcessById throws ArgumentException for a process that is not running, and the
            // catch below then skips the descriptor. On the start-time check, a 3 ms gap keeps the
            // descriptor while a gap of one second or more drops it.
            using var process=Process.GetProcessById(host.GetProperty("processId").GetInt32());
            // PID reuse must never reactivate an old descriptor: compare the immutable start time too
            // (within a second: on Linux another process reads it a few milliseconds off).
            if(process.HasExited||!DateTime.TryParse(host.GetProperty("processStartedUtc").GetString(),null,System.Globalization.DateTimeStyles.RoundtripKind,out var started)||Math.Abs((process.StartTime.ToUniversalTime()-started.ToUniversalTime()).TotalSeconds)>=1)continue;
            // A descriptor without a usable pipe name cannot be connected to, so it is skipped.
            if(string.IsNullOrWhiteSpace(host.GetProperty("pipeName").GetString()))continue;
            // Only the exception matters here: a project path that Path.GetFullPath rejects makes
            // the catch skip this descriptor.
            if(host.TryGetProperty("projectPath",out var p)&&!string.IsNullOrWhiteSpace(p.GetString()))Path.GetFullPath(p.GetString()!);
            // The element is cloned because it must outlive the disposed JsonDocument.
            result.Add(host.Clone());
        }
        catch(Exception ex) when(ex is IOException or UnauthorizedAccessException or JsonException or ArgumentException or InvalidOperationException or KeyNotFoundException or System.ComponentModel.Win32Exception) {}
    }
    return result;
}
/// <summary>
/// The choice is recorded by pipe name, process ID and start time, so a later instance that reuses
/// the pipe name or PID does not match it.
/// </summary>
public static void SelectDesktop(string pipeName,string? dataRoot=null)
{
    // A pipe name with directory parts is refused, so the descriptor path stays inside mcp-hosts.
    if(Path.GetFileName(pipeName)!=pipeName)throw new ArgumentException("Invalid window identifier.",nameof(pipeName));
    dataRoot??=DataRoot;
    using var document=JsonDocument.Parse(File.ReadAllText(Path.Combine(dataRoot,"mcp-hosts",pipeName+".json")));var host=document.RootElement;
    // The descriptor must name itself and have its external connection enabled; liveness is
    // checked later by ResolveDesktop.
    if(host.GetProperty("pipeName").GetString()!=pipeName||!IsExternal(host))throw new InvalidOperationException("Enable this window's ChatGPT connection first.");
    BridgeInstallation.WriteJson(Path.Combine(dataRoot,"mcp-selected-host.json"),new{pipeName,processId=host.GetProperty("processId").GetInt32(),processStartedUtc=host.GetProperty("processStartedUtc").GetString()});
}
public static string? SelectedDesktopPipe(string? dataRoot=null)
{
    var file=Path.Combine(dataRoot??DataRoot,"mcp-selected-host.json");if(!File.Exists(file))return null;
    // A missing, unreadable or malformed selection yields null instead of an error.
    try{using var document=JsonDocument.Parse(File.ReadAllText(file));return document.RootElement.GetProperty("pipeName").GetString();}catch(Exception ex) when(ex is IOException or JsonException or KeyNotFoundException){return null;}
}
/// <summary>
/// Only a JSON true counts; a missing property, false, or the string "true" does not.
/// </summary>
static bool IsExternal(JsonElement host)=>host.TryGetProperty("externalConnectionEnabled",out var value)&&value.ValueKind==JsonValueKind.True;
public static string ResolveDesktop(string? dataRoot=null)
{
    dataRoot??=DataRoot;var hosts=ListHosts(dataRoot).Where(IsExternal).ToList();
    var selectedFile=Path.Combine(dataRoot,"mcp-selected-host.json");
    // When a selection exists on disk, only a host matching all three recorded values remains, so
    // a closed or restarted window fails here rather than falling back to another window.
    if(File.Exists(selectedFile)){using var document=JsonDocument.Parse(File.ReadAllText(selectedFile));var selected=document.RootElement;
        hosts=hosts.Where(h=>h.GetProperty("pipeName").GetString()==selected.GetProperty("pipeName").GetString()&&h.GetProperty("processId").GetInt32()==selected.GetProperty("processId").GetInt32()&&h.GetProperty("processStartedUtc").GetString()==selected.GetProperty("processStartedUtc").GetString()).ToList();
        if(hosts.Count==0)throw new InvalidOperationException("The selected dossier window is closed or its connection is disabled. In the desired window, open ChatGPT connection and select Use this window.");}
    if(hosts.Count==0)throw new InvalidOperationException("Open a dossier and enable its ChatGPT connection.");
    // Without a selection, exactly one enabled live host is required.
    if(hosts.Count>1)throw new InvalidOperationException("Several dossier windows are connected. In the desired window, open ChatGPT connection and select Use this window.");
    return hosts[0].GetProperty("pipeName").GetString()!;
}
internal static string? Resolve(string? projectPath)
{
    // Unlike ResolveDesktop, this considers every live host, whether or not its external
    // connection is enabled.
    var hosts=ListHosts();
    if(!string.IsNullOrWhiteSpace(projectPath))
    {
        // Both sides are made absolute, stripped of trailing separators and compared ignoring
        // case, so /work/Proj/ and /work/proj match.
        var expected=Path.GetFullPath(projectPath).TrimEnd(Path.DirectorySeparatorChar,Path.AltDirectorySeparatorChar);
        hosts=hosts.Where(host=>host.TryGetProperty("projectPath",out var value)&&!string.IsNullOrWhiteSpace(value.GetString())&&string.Equals(Path.GetFullPath(value.GetString()!).TrimEnd(Path.DirectorySeparatorChar,Path.AltDirectorySeparatorChar),expected,StringComparison.OrdinalIgnoreCase)).ToList();
        if(hosts.Count==0)throw new InvalidOperationException("No running desktop MCP connection exposes the requested project. Open that project and enable its ChatGPT connection.");
    }
    // With no project path given, more than one live host is treated as ambiguous.
    if(hosts.Count>1)throw new InvalidOperationException("Several desktop MCP hosts match. Select one project using --project, or use EACDOSSIER_CODEX_PIPE_NAME for an explicit instance.");
    // No live registry entry is not a communications error; routing can surface the desktop state precisely.
    return hosts.Count==1?hosts[0].GetProperty("pipeName").GetString():null;
}
}
