namespace Host.Tests;

public class McpStdioHostTests
{
    [Fact]
    public void Placeholder() => Assert.True(true);
}
