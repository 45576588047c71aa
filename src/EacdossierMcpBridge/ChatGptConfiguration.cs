/*
 * Adds or updates an mcp_servers.selmeto entry in the Codex config.toml, so that it launches the
 * installed bridge with --desktop. Install reads the file under a cross-process lock and passes
 * the text to Update. It then installs the bridge files and replaces the config only when the
 * bytes differ, keeping a timestamped backup. The remaining helpers build the server table, apply
 * offset-based text edits, split TOML keys into parts and check that edited text still parses.
 */
using System.Security.Cryptography;
using System.Text;
using Tomlyn;
using Tomlyn.Model;
using Tomlyn.Syntax;

/// <summary>
/// BackupPath is empty when no file existed or when nothing changed.
/// </summary>
public sealed record ConfigurationResult(string ConfigPath,string BackupPath,string BridgePath,bool Changed);
public static partial class ChatGptConfiguration {
// A non-empty CODEX_HOME replaces the default home; relative values are resolved against the
// current working directory.
public static string ConfigPath{get{var codexHome=Environment.GetEnvironmentVariable("CODEX_HOME");var home=!string.IsNullOrEmpty(codexHome)?Path.GetFullPath(codexHome):Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),".codex");return Path.Combine(home,"config.toml");}}
/// <summary>
/// Renders a sample configuration for the given command as TOML text.
/// </summary>
public static string Example(string command)=>WithoutParentHeader(Toml.FromModel(new TomlTable{["mcp_servers"]=new TomlTable{["selmeto"]=Server(new TomlTable(),command)}}));
static TomlTable Server(TomlTable server,string command)
{
    // These keys are dropped so that a reused table holds only command-based launch settings.
    foreach(var key in new[]{"url","cwd","experimental_environment","auth","bearer_token_env_var","http_headers","env_http_headers","http_headers_helper"})server.Remove(key);
    server["command"]=command;
    server["args"]=new TomlArray {"--desktop"};
    server["enabled"]=true;
    // TryAdd keeps timeouts a user already set; the defaults of 30 and 300 seconds apply only when
    // the keys are absent.
    server.TryAdd("startup_timeout_sec",30L);
    server.TryAdd("tool_timeout_sec",300L);
    return server;
}
/// <summary>
/// The text is returned unchanged when it parses; any parse error aborts before anything is
/// written.
/// </summary>
static string Validate(string text)
{
    var result=Toml.Parse(text);
    if(result.HasErrors)throw new InvalidDataException("CONFIG_LAYOUT_UNSUPPORTED: the configuration could not be updated without conflicting tables; no settings were changed.");
    return text;
}
/// <summary>
/// Edits are applied from the highest offset down, so each Start still points into unchanged text.
/// For example, with edits at 10 and 40, the one at 40 goes first and leaves offset 10 valid.
/// </summary>
static string ApplyEdits(string text,List<(int Start,int Length,string Replacement)> edits)
{foreach(var edit in edits.OrderByDescending(e=>e.Start))text=text.Remove(edit.Start,edit.Length).Insert(edit.Start,edit.Replacement);return text;}
/// <summary>
/// A key path belongs to this entry when it begins with mcp_servers then selmeto, so deeper keys
/// such as mcp_servers.selmeto.env count too.
/// </summary>
static bool IsOwned(string[] path)=>path.Length>=2&&path[0]=="mcp_servers"&&path[1]=="selmeto";
static string[] Parts(KeySyntax key)=>[KeyText(key.Key),..key.DotKeys.Select(k=>KeyText(k.Key))];
/// <summary>
/// Quoted keys give their unquoted value, so mcp_servers."selmeto" yields the same parts as the
/// bare form.
/// </summary>
static string KeyText(BareKeyOrStringValueSyntax key)=>key is StringValueSyntax s?s.Value:key.ToString().Trim();
public static ConfigurationResult Install(string sourceDirectory,string? dataRoot=null,string? configPath=null)
{
    dataRoot ??= LocalHostDiscovery.DataRoot;
    configPath=Path.GetFullPath(configPath??ConfigPath);Directory.CreateDirectory(Path.GetDirectoryName(configPath)!);
    // Cross-process Codex GUI installers must serialize read/modify/replace, not only the file replacement.
    using var configLock=new FileStream(configPath+".selmeto.lock",FileMode.OpenOrCreate,FileAccess.ReadWrite,FileShare.None);
    var exists=File.Exists(configPath);var original=exists?File.ReadAllBytes(configPath):[];
    // Decoding throws on invalid UTF-8, so an unreadable config stops setup before anything
    // changes.
    var utf8=new UTF8Encoding(false,true);
    // A leading BOM is stripped before parsing and restored when the updated bytes are built.
    var hasBom=original.AsSpan().StartsWith(Encoding.UTF8.Preamble);
    var originalText=utf8.GetString(original.AsSpan(hasBom?3:0));
    var bridge=BridgeInstallation.CommandPath(dataRoot);
    var updatedText=Update(originalText,bridge);
    var updated=(hasBom?Encoding.UTF8.Preamble.ToArray():Array.Empty<byte>()).Concat(utf8.GetBytes(updatedText)).ToArray();
    // The bridge is installed even when the config needs no change, and before the config is
    // written to point at it.
    BridgeInstallation.Install(sourceDirectory,dataRoot);
    if(updated.AsSpan().SequenceEqual(original))return new ConfigurationResult(configPath,"",bridge,false);
    var temp=configPath+"."+Guid.NewGuid().ToString("N")+".tmp";
    // The UTC timestamp plus a GUID keeps each backup name unique; there is no backup when the
    // file did not exist.
    var backup=exists?configPath+".selmeto-"+DateTime.UtcNow.ToString("yyyyMMdd-HHmmss")+"-"+Guid.NewGuid().ToString("N")+".bak":"";
    try
    {
        File.WriteAllBytes(temp,updated);
        // Another desktop installation might have changed Codex's file while this one was reading it.
        if(File.Exists(configPath)!=exists||exists&&!File.ReadAllBytes(configPath).AsSpan().SequenceEqual(original))throw new IOException("CONFIG_CHANGED: another program changed config.toml; retry setup.");
        // File.Replace swaps the new file in and keeps the previous contents at the backup path.
        if(exists)File.Replace(temp,configPath,backup);else File.Move(temp,configPath);
    }
    finally{if(File.Exists(temp))File.Delete(temp);}
    return new ConfigurationResult(configPath,backup,bridge,true);
}
}
