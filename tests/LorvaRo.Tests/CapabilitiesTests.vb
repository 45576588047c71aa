' Checks the capabilities report and the command-line front end in two ways: by running the
' program with arguments and parsing what it prints, and by calling DossierApplication directly
' against a temporary asset folder. The second test copies only Default.db into that folder, so
' one required asset is present and another is absent. The last test covers the exit codes: 0 with
' no arguments and for version, and 2 for an unknown command or option, each with an error code in
' the error output.
Imports System.IO
Imports System.Text.Json
Imports LorvaRo.ApplicationServices

Public Class CapabilitiesTests
    <Fact>
    Public Sub CapabilitiesReportTheEnvironmentAndEveryAsset()
        Dim output As String = Nothing
        ' Exit code 0 is the success path. The output must be one JSON document, or
        ' JsonDocument.Parse throws before any property is checked.
        Assert.Equal(0, TestProjects.RunProgram(output, "capabilities"))
        Dim root = JsonDocument.Parse(output).RootElement
        Assert.True(root.GetProperty("headless").GetBoolean())
        Assert.Contains("create-project", root.GetProperty("supportedCommands").EnumerateArray().Select(Function(item) item.GetString()))
        ' Features are keyed by name so each check reads one availability flag. ToDictionary
        ' throws on a duplicate key, so a feature reported twice fails the test here.
        Dim features = root.GetProperty("features").EnumerateArray().ToDictionary(Function(item) item.GetProperty("name").GetString(),
                                                                                  Function(item) item.GetProperty("available").GetBoolean())
        Assert.True(features("sqlite"))
        Assert.True(features("default-database"))
        Assert.True(features("project-template"))
        ' For the schema feature only its presence in the list is checked, not whether it is
        ' available.
        Assert.True(features.ContainsKey("r022-schema-v1.1.0"))
    End Sub

    <Fact>
    Public Sub MissingAssetIsReportedUnavailable()
        Dim assets = TestProjects.NewTempFolder()
        Try
            ' Only the database is copied, so the project template is missing from this asset
            ' folder.
            File.Copy(Path.Combine(AppContext.BaseDirectory, "Default.db"), Path.Combine(assets, "Default.db"))
            Using application As New DossierApplication(assets)
                Dim capabilities = application.GetCapabilities()
                ' A missing asset does not fail the call: the outcome stays Success, and the gap
                ' shows only in the feature list.
                Assert.Equal(DossierApplicationOutcome.Success, capabilities.Outcome)
                Dim features = capabilities.Result.Features.ToDictionary(Function(item) item.Name)
                Assert.True(features("default-database").Available)
                Assert.False(features("project-template").Available)
                ' The missing template still appears in the list, marked Required and not
                ' available.
                Assert.True(features("project-template").Required)
            End Using
        Finally
            TestProjects.DeleteFolder(assets)
        End Try
    End Sub

    <Fact>
    Public Sub ProgramAnswersVersionHelpAndBadArguments()
        Dim output As String = Nothing
        Assert.Equal(0, TestProjects.RunProgram(output))
        Assert.Contains("capabilities", output)

        Assert.Equal(0, TestProjects.RunProgram(output, "version", "--json"))
        Assert.False(String.IsNullOrEmpty(JsonDocument.Parse(output).RootElement.GetProperty("applicationVersion").GetString()))

        Dim errorOutput As String = Nothing
        ' Exit code 2 marks rejected arguments, and the error output names the reason by its code.
        Assert.Equal(2, RunProgramFailure(errorOutput, "frobnicate"))
        Assert.Contains("UNKNOWN_COMMAND", errorOutput)
        Assert.Equal(2, RunProgramFailure(errorOutput, "version", "--bogus"))
        Assert.Contains("UNKNOWN_OPTION", errorOutput)
    End Sub
End Class
