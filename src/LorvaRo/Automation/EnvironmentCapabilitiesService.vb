' Builds the single result the capabilities command reports: fixed runtime facts first, then a
' list of feature probes. Each probe returns a finished EnvironmentCapabilityInfo and records
' expected failures as Available false instead of throwing. ProbeSqlite must run before
' ProbeDefaultDatabase, which receives its Available flag and opens the database file only when
' the provider loaded. Schema probe names are derived from RegulatoryXmlSchemaCatalog, so they
' follow the catalog's file names. Exceptions the probes do not filter reach the catch in
' GetCapabilities, which marks the whole result as failed.
Imports System.Data.SQLite
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Automation
    ''' <summary>
    ''' Describes the running environment and whether what the commands need at run time is there:
    ''' the SQLite provider, and the assets in the asset directory (Default.db and the dossier
    ''' template for create-project, the R.022 schemas for package inspection). A missing feature is
    ''' reported, not treated as a failure; only an unexpected exception fails the call.
    ''' </summary>
    Friend NotInheritable Class EnvironmentCapabilitiesService
        ''' <summary>
        ''' Reported as the supported commands. This list is separate from the Select Case in the
        ''' CLI's Main, so a new command appears here only if it is also added to this array.
        ''' </summary>
        Private Shared ReadOnly SupportedCommandNames As String() = {
            "help", "version", "capabilities", "status", "create-project", "validate", "export", "close",
            "mcp", "read-project", "apply-changes", "inspect-package", "reverse-validate"
        }

        ''' <summary>
        ''' The private constructor leaves only the Shared members usable.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A blank asset directory means the program's own folder.
        ''' </summary>
        Public Shared Function GetCapabilities(assetDirectory As String) As EnvironmentCapabilitiesResult
            ' ApiVersion and Headless are set outside the Try, so even a failed result still
            ' carries them.
            Dim result As New EnvironmentCapabilitiesResult With {
                .ApiVersion = AutomationContract.CurrentVersion,
                .Headless = AutomationExecutionContext.IsHeadless
            }
            Try
                ' Appending an empty string turns a Nothing version into "" rather than leaving
                ' the field null.
                result.ApplicationVersion = Assembly.GetExecutingAssembly().GetName().Version?.ToString() & ""
                result.OperatingSystem = RuntimeInformation.OSDescription
                result.Framework = RuntimeInformation.FrameworkDescription
                result.ProcessArchitecture = RuntimeInformation.ProcessArchitecture.ToString()
                result.OsArchitecture = RuntimeInformation.OSArchitecture.ToString()
                result.Is64BitProcess = Environment.Is64BitProcess
                result.Is64BitOperatingSystem = Environment.Is64BitOperatingSystem
                result.LongPathsEnabled = ReadLongPathsEnabled()
                ' ToList copies the shared array, so changing the result's list cannot alter
                ' SupportedCommandNames.
                result.SupportedCommands = SupportedCommandNames.ToList()

                ' A relative directory resolves against the current working directory through
                ' GetFullPath.
                Dim assets = If(String.IsNullOrWhiteSpace(assetDirectory), AppContext.BaseDirectory, Path.GetFullPath(assetDirectory))
                Dim sqlite = ProbeSqlite()
                Dim defaultDatabase = Path.Combine(assets, "Default.db")
                result.Features = New List(Of EnvironmentCapabilityInfo) From {
                    sqlite,
                    ProbeDefaultDatabase(defaultDatabase, sqlite.Available),
                    ProbeFile("project-template", Path.Combine(assets, "TemplateEAEUDossier_v9.xml"), True, "create-project"),
                    ProbeSchema(assets, RegulatoryXmlSchemaCatalog.Version100Index),
                    ProbeSchema(assets, RegulatoryXmlSchemaCatalog.Version110Index)
                }
                ' Reached only after every probe returned, so missing files or an unloadable
                ' provider still give Success True.
                result.Success = True
            Catch ex As Exception
                result.Success = False
                ' The message is fixed; the exception text goes only to the details.
                result.ErrorInfo = ProjectStatusService.CreateError("CAPABILITIES_FAILED", "The environment could not be inspected.", ex.Message)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Only Windows limits paths unless the machine setting is on; other systems have no such
        ''' limit for .NET.
        ''' </summary>
        Private Shared Function ReadLongPathsEnabled() As Boolean
            ' Other systems report true without any lookup.
            If Not OperatingSystem.IsWindows() Then Return True
            Try
                ' GetValue returns Nothing when the key is absent, and the default 0 when only the
                ' value is missing.
                Dim value = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\FileSystem", "LongPathsEnabled", 0)
                ' Only exactly 1 counts as enabled, so a value of 0 or 2 both read as false.
                Return value IsNot Nothing AndAlso Convert.ToInt32(value, Globalization.CultureInfo.InvariantCulture) = 1
            Catch ex As Exception When TypeOf ex Is Security.SecurityException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                ' Access and IO failures read as disabled; any other exception propagates and
                ' fails the whole call.
                Return False
            End Try
        End Function

        Private Shared Function ProbeSqlite() As EnvironmentCapabilityInfo
            Dim feature As New EnvironmentCapabilityInfo With {.Name = "sqlite", .Required = True}
            Try
                ' An in-memory database touches no file, so this checks only that the native
                ' provider loads and answers a query.
                Using connection As New SQLiteConnection("Data Source=:memory:;Version=3;")
                    connection.Open()
                    Using command As New SQLiteCommand("SELECT sqlite_version();", connection)
                        feature.Details = "SQLite " & Convert.ToString(command.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
                    End Using
                End Using
                ' Set only after the query succeeds. On a caught failure it keeps its default,
                ' while Required stays True.
                feature.Available = True
            Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is BadImageFormatException OrElse
                                       TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is TypeInitializationException OrElse
                                       TypeOf ex Is SQLiteException
                ' Only load failures and SQLite errors are caught here; anything else reaches
                ' GetCapabilities.
                feature.Details = "The SQLite provider does not load: " & ex.Message
            End Try
            Return feature
        End Function

        ''' <summary>
        ''' Present and, when SQLite loads, readable with the TreeNodeDefault table the template
        ''' builder reads.
        ''' </summary>
        Private Shared Function ProbeDefaultDatabase(filePath As String, sqliteAvailable As Boolean) As EnvironmentCapabilityInfo
            Dim feature = ProbeFile("default-database", filePath, True, "create-project")
            ' When SQLite does not load, a present file stays Available without being opened,
            ' because it cannot be checked.
            If Not feature.Available OrElse Not sqliteAvailable Then Return feature
            Try
                ' A UNC path gets two more leading backslashes in Data Source. Read Only keeps the
                ' probe from writing to the asset.
                Using connection As New SQLiteConnection((New SQLiteConnectionStringBuilder With {.DataSource = If(filePath.StartsWith("\\"), "\\", "") & filePath}).ToString() & ";Version=3;Read Only=True;")
                    connection.Open()
                    ' A file that opens but lacks the table is marked unavailable with that
                    ' reason.
                    If Not DossierSequenceAnnotationStore.TableExists(connection, "TreeNodeDefault") Then
                        feature.Available = False
                        feature.Details = "TreeNodeDefault is missing in " & filePath
                    End If
                End Using
            Catch ex As SQLiteException
                ' Only SQLiteException is caught; other exceptions propagate to GetCapabilities.
                feature.Available = False
                feature.Details = "Unreadable: " & filePath & " (" & ex.Message & ")"
            End Try
            Return feature
        End Function

        Private Shared Function ProbeSchema(assets As String, schemaIndex As Integer) As EnvironmentCapabilityInfo
            ' The file name is the second half of the catalog's schemaLocation pair.
            Dim fileName = RegulatoryXmlSchemaCatalog.GetSchemaLocation(schemaIndex).Split(" "c).Last()
            ' The text after the last underscore becomes the feature suffix, so a file named
            ' x_v2.xsd yields r022-schema-v2.
            Dim version = Path.GetFileNameWithoutExtension(fileName).Split("_"c).Last()
            ' Schemas are looked up in the xsd subfolder and are not marked Required.
            Return ProbeFile("r022-schema-" & version, Path.Combine(assets, "xsd", fileName), False, "inspect-package and reverse-validate")
        End Function

        Private Shared Function ProbeFile(name As String, filePath As String, required As Boolean, usedBy As String) As EnvironmentCapabilityInfo
            ' File.Exists returns false instead of throwing on an invalid path or denied access,
            ' so those cases also read as missing.
            Dim present = File.Exists(filePath)
            Return New EnvironmentCapabilityInfo With {
                .Name = name,
                .Required = required,
                .Available = present,
                .Details = If(present, filePath, "Missing: " & filePath & " (needed by " & usedBy & ")")
            }
        End Function
    End Class
End Namespace
