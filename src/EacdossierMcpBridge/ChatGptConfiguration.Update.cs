using Tomlyn;
using Tomlyn.Model;
using Tomlyn.Syntax;

public static partial class ChatGptConfiguration {
// Toml.FromModel writes the implicit parent as an empty "[mcp_servers]" line; the entry starts at its own header.
static string WithoutParentHeader(string text)
{
    var end=text.IndexOf('\n');
    return end>=0&&text[..end].TrimEnd('\r')=="[mcp_servers]"?text[(end+1)..]:text;
}
// Only the fragments owned by mcp_servers.selmeto are rewritten: the first owned table is replaced in place,
// the other owned tables and keys are removed, and without an owned table the entry is appended.
// Comments, other servers and layout stay byte for byte, so a second run changes nothing.
static string Update(string text,string bridgePath)
{
    var document=Toml.Parse(text);
    if(document.HasErrors)throw new InvalidDataException("CONFIG_INVALID: config.toml is not valid TOML ("+document.Diagnostics.First(d=>d.Kind==DiagnosticMessageKind.Error)+"); no settings were changed.");
    var tables=new List<SyntaxNode>();var keys=new List<SyntaxNode>();
    foreach(var keyValue in document.KeyValues)if(IsOwned(Parts(keyValue.Key!)))keys.Add(keyValue);
    foreach(var table in document.Tables)
    {
        var header=Parts(table.Name!);
        if(IsOwned(header)){tables.Add(table);continue;}
        foreach(var keyValue in table.Items)if(IsOwned([..header,..Parts(keyValue.Key!)]))keys.Add(keyValue);
    }
    var model=Toml.ToModel(document);
    var existing=model.TryGetValue("mcp_servers",out var servers)&&servers is TomlTable serverTable&&serverTable.TryGetValue("selmeto",out var owned)?owned as TomlTable:null;
    if(existing is not null)Plain(existing);
    var newline=text.Contains("\r\n")?"\r\n":"\n";
    var entry=WithoutParentHeader(Toml.FromModel(new TomlTable{["mcp_servers"]=new TomlTable{["selmeto"]=Server(existing??new TomlTable(),bridgePath)}})).TrimEnd('\r','\n').ReplaceLineEndings(newline)+newline;
    var edits=tables.Concat(keys).Select(node=>(Start:node.Span.Start.Offset,Length:node.Span.End.Offset-node.Span.Start.Offset+1,Replacement:"")).ToList();
    if(tables.Count>0)edits[0]=edits[0] with {Replacement=entry};
    var result=ApplyEdits(text,edits);
    if(tables.Count==0)result+=(result.Length==0?"":result.EndsWith('\n')?newline:newline+newline)+entry;
    return Validate(result);
}
// The owned entry is rendered without the parsed comments and layout: Tomlyn attaches the comments that follow
// a table to its last key, and those stay in the untouched text.
static TomlTable Plain(TomlTable table)
{
    table.PropertiesMetadata=null;
    foreach(var value in table.Values)foreach(var inner in value is TomlTable t?[t]:value is IEnumerable<object> list?list.OfType<TomlTable>():[])Plain(inner);
    return table;
}
}
