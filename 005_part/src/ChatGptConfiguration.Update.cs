// TEMPORARY SKELETON (issue 17): replaced by the real members.
public static partial class ChatGptConfiguration
{
    private static string WithoutParentHeader(string toml) => throw new NotImplementedException();
    private static string Update(string text, string bridgeCommandPath) => throw new NotImplementedException();
}
