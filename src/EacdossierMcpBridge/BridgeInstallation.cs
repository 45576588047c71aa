/*
 * Installs the bridge's runtime files into a McpConnection folder under the data root, and lets
 * the launcher there hand each run to a content-addressed copy. Install hashes the whole file set
 * into a version name and stores the files under versions/<hash>. It then fills in any missing
 * top-level files and finally records the hash in runtime.json. ForwardToInstalledRuntime reads
 * the runtime.json next to the running executable, starts that version's launcher and pipes
 * standard input, output and error through it. New files are written under a temporary name and
 * then moved into place.
 */
using System.Security.Cryptography;
using System.Diagnostics;
using System.Text.Json;

public static class BridgeInstallation {
// The apphost has no .exe suffix outside Windows.
static string Launcher => OperatingSystem.IsWindows() ? "EacdossierMcpBridge.exe" : "EacdossierMcpBridge";
/// <summary>
/// The launcher comes first in this list, so the reversed loop in Install writes it last.
/// </summary>
static readonly string[] Files = [Launcher,"EacdossierMcpBridge.dll","EacdossierMcpBridge.deps.json","EacdossierMcpBridge.runtimeconfig.json","Tomlyn.dll","EacdossierMcpBridge.NOTICES.txt"];
public static string CommandPath(string? dataRoot = null) => Path.Combine(dataRoot ?? LocalHostDiscovery.DataRoot,"McpConnection",Launcher);
public static void Install(string sourceDirectory,string dataRoot) {
    var destination=Path.GetDirectoryName(CommandPath(dataRoot))!;
    // Every source file is read before any directory or lock is created, so a missing source file
    // throws without touching the destination.
    var files=Files.Select(name=>(name,bytes:File.ReadAllBytes(Path.Combine(sourceDirectory,name)))).ToArray();
    Directory.CreateDirectory(destination);
    // The lock is held with FileShare.None until Install returns, so a concurrent installer cannot
    // open it and installs into the same folder do not interleave.
    using var installLock=new FileStream(Path.Combine(destination,"install.lock"),FileMode.OpenOrCreate,FileAccess.ReadWrite,FileShare.None);
    using var hash=IncrementalHash.CreateHash(HashAlgorithmName.SHA256);
    foreach(var file in files)hash.AppendData(file.bytes);
    // SHA-256 yields 32 bytes, so the version name is 64 lowercase hex characters; changing any
    // file, or the file order, produces a new folder.
    var version=Convert.ToHexString(hash.GetHashAndReset()).ToLowerInvariant();
    var versionRoot=Path.Combine(destination,"versions",version);Directory.CreateDirectory(versionRoot);
    foreach(var file in files){
        var target=Path.Combine(versionRoot,file.name);
        // A version file that already exists must match byte for byte; if it does not, Install
        // throws instead of overwriting it.
        if(!File.Exists(target)) WriteNewFile(target,file.bytes);
        else if(!File.ReadAllBytes(target).AsSpan().SequenceEqual(file.bytes))throw new InvalidDataException("Installed MCP runtime is damaged: "+file.name);
    }
    // Going in reverse order writes the launcher only after the files it loads are present.
    foreach(var file in files.Reverse()){
        var active=Path.Combine(destination,file.name);
        // Missing active files are repaired, but an already active file is never overwritten in place.
        // This keeps the running launcher and all previously selected versions immutable.
        if(!File.Exists(active)) WriteNewFile(active,file.bytes);
    }
    // This is written last, so the selector names a version only after every file of that version
    // is in place.
    WriteJson(Path.Combine(destination,"runtime.json"),new{version});
}
// Never replace a running executable or DLL. Temporary files prevent torn writes.
static void WriteNewFile(string destination,byte[] bytes){var temp=destination+"."+Guid.NewGuid().ToString("N")+".tmp";try{File.WriteAllBytes(temp,bytes);if(!OperatingSystem.IsWindows()&&Path.GetFileName(destination)==Launcher)File.SetUnixFileMode(temp,File.GetUnixFileMode(temp)|UnixFileMode.UserExecute|UnixFileMode.GroupExecute|UnixFileMode.OtherExecute);File.Move(temp,destination);}finally{if(File.Exists(temp))File.Delete(temp);}}
internal static async Task<int?> ForwardToInstalledRuntime(string[] args)
{
    // The selector is looked for next to the running executable; if it is absent the method
    // returns null and starts nothing.
    var directory=AppContext.BaseDirectory; var selector=Path.Combine(directory,"runtime.json");
    if(!File.Exists(selector))return null;
    using var json=JsonDocument.Parse(File.ReadAllText(selector));
    var version=json.RootElement.GetProperty("version").GetString()!;
    // Accepting only 64 hex digits keeps the value to a single directory name directly under
    // versions.
    if(version.Length!=64||version.Any(c=>!Uri.IsHexDigit(c)))throw new InvalidDataException("Invalid installed MCP runtime identifier.");
    var startInfo=new ProcessStartInfo(Path.Combine(directory,"versions",version,Launcher)){UseShellExecute=false,CreateNoWindow=true,RedirectStandardInput=true,RedirectStandardOutput=true,RedirectStandardError=true};
    foreach(var argument in args)startInfo.ArgumentList.Add(argument);
    using var child=Process.Start(startInfo)??throw new IOException("Could not start the installed MCP runtime.");
    // Input is pumped in the background. An IOException means the child stopped reading, and
    // closing its input tells the child that no more input follows.
    _=Task.Run(async()=>{try{await Console.OpenStandardInput().CopyToAsync(child.StandardInput.BaseStream);}catch(IOException){}finally{child.StandardInput.Close();}});
    var output=child.StandardOutput.BaseStream.CopyToAsync(Console.OpenStandardOutput());
    var error=child.StandardError.BaseStream.CopyToAsync(Console.OpenStandardError());
    await child.WaitForExitAsync();
    // Output and error are awaited after exit, so data still buffered in the pipes is copied
    // before the exit code is returned.
    await Task.WhenAll(output,error);
    return child.ExitCode;
}
// A crash can never leave a partially-written file in place.
internal static void WriteJson(string path, object value) { Directory.CreateDirectory(Path.GetDirectoryName(path)!); var temp = path + "." + Guid.NewGuid().ToString("N") + ".tmp"; try { File.WriteAllBytes(temp, JsonSerializer.SerializeToUtf8Bytes(value)); File.Move(temp, path, true); } finally { if (File.Exists(temp)) File.Delete(temp); } }
}
