Imports System

''' <summary>
''' Resolves machine-local application status directories.
''' </summary>
Public NotInheritable Class ApplicationDataPaths

    Public Const RoamingRootOverrideEnvironmentVariable As String = "ARSDC_ROAMING_DATA_ROOT"

    Public Const LocalRootOverrideEnvironmentVariable As String = "ARSDC_LOCAL_DATA_ROOT"

    ''' <summary>
    ''' Only shared members are used, so instances cannot be created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns %APPDATA%\ZalvaRo\LorvaRo unless the
    ''' <see cref="RoamingRootOverrideEnvironmentVariable"/> environment variable selects another root.
    ''' </summary>
    Public Shared Function GetRoamingRoot() As String
        Return ResolveRoot(RoamingRootOverrideEnvironmentVariable, Environment.SpecialFolder.ApplicationData)
    End Function

    ''' <summary>
    ''' Returns %LOCALAPPDATA%\ZalvaRo\LorvaRo unless the
    ''' <see cref="LocalRootOverrideEnvironmentVariable"/> environment variable selects another root.
    ''' </summary>
    Public Shared Function GetLocalRoot() As String
        Return ResolveRoot(LocalRootOverrideEnvironmentVariable, Environment.SpecialFolder.LocalApplicationData)
    End Function

    Private Shared Function ResolveRoot(overrideVariableName As String,
                                        defaultSpecialFolder As Environment.SpecialFolder) As String
        Dim overriddenRoot As String = Environment.GetEnvironmentVariable(overrideVariableName)
        ' An override that is unset, empty or only whitespace is ignored and the default
        ' folder is used instead. A set value is trimmed and made absolute, so a relative
        ' value such as "data" resolves against the current working directory.
        If Not String.IsNullOrWhiteSpace(overriddenRoot) Then
            Return IO.Path.GetFullPath(overriddenRoot.Trim())
        End If

        ' The directory is only computed here, never created, so callers must create it before
        ' writing to it.
        Return IO.Path.Combine(
            Environment.GetFolderPath(defaultSpecialFolder),
            "ZalvaRo",
            "LorvaRo")
    End Function

End Class
