' Describes the running build, read from a build-info.json file in the given base directory, with
' camel-case JSON names set by the attributes. Load returns a fallback instead of throwing when
' that file is missing, empty of a build id or unreadable. CreateFallback builds that fallback
' from the caller's version and edition, and the same fallback also fills a loaded identity's
' blank edition or version.
Option Strict On
Option Explicit On

Imports System
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization

Public NotInheritable Class ProductBuildIdentity

    Public Const FileName As String = "build-info.json"

    ''' <summary>
    ''' Stays 1 when the file omits schemaVersion, since the deserializer keeps the initializer's
    ''' value.
    ''' </summary>
    <JsonPropertyName("schemaVersion")>
    Public Property SchemaVersion As Integer = 1

    <JsonPropertyName("productEdition")>
    Public Property ProductEdition As String = String.Empty

    <JsonPropertyName("applicationVersion")>
    Public Property ApplicationVersion As String = String.Empty

    <JsonPropertyName("buildId")>
    Public Property BuildId As String = String.Empty

    <JsonPropertyName("buildCommit")>
    Public Property BuildCommit As String = String.Empty

    <JsonPropertyName("sourceModified")>
    Public Property SourceModified As Boolean

    <JsonPropertyName("generatedAtUtc")>
    Public Property GeneratedAtUtc As DateTimeOffset?

    Public Shared Function Load(ByVal baseDirectory As String,
                                ByVal applicationVersion As String,
                                ByVal productEdition As String) As ProductBuildIdentity
        ' Built up front because the early returns, the catch and the patching below all use it.
        Dim fallback As ProductBuildIdentity = CreateFallback(applicationVersion, productEdition)
        If String.IsNullOrWhiteSpace(baseDirectory) Then
            Return fallback
        End If

        Dim buildInfoPath As String = Path.Combine(baseDirectory, FileName)
        If Not File.Exists(buildInfoPath) Then
            Return fallback
        End If

        Try
            Dim options As New JsonSerializerOptions With {
                .PropertyNameCaseInsensitive = True
            }
            Dim buildIdentity As ProductBuildIdentity = JsonSerializer.Deserialize(Of ProductBuildIdentity)(File.ReadAllText(buildInfoPath), options)

            ' A file without a usable buildId is treated as absent, so the whole fallback replaces
            ' it rather than a partial identity.
            If buildIdentity Is Nothing OrElse String.IsNullOrWhiteSpace(buildIdentity.BuildId) Then
                Return fallback
            End If

            If String.IsNullOrWhiteSpace(buildIdentity.ProductEdition) Then
                buildIdentity.ProductEdition = fallback.ProductEdition
            End If
            If String.IsNullOrWhiteSpace(buildIdentity.ApplicationVersion) Then
                buildIdentity.ApplicationVersion = fallback.ApplicationVersion
            End If
            Return buildIdentity
        Catch
            Return fallback
        End Try
    End Function

    Private Shared Function CreateFallback(ByVal applicationVersion As String, ByVal productEdition As String) As ProductBuildIdentity
        ' Blank inputs get defaults. With Nothing for both, the result has version "unknown",
        ' edition "Development" and BuildId "unknown-development", and is marked SourceModified.
        Dim versionText As String = If(applicationVersion, String.Empty).Trim()
        If versionText = String.Empty Then
            versionText = "unknown"
        End If
        Dim editionText As String = If(productEdition, String.Empty).Trim()
        If editionText = String.Empty Then
            editionText = "Development"
        End If

        Return New ProductBuildIdentity With {
            .ProductEdition = editionText,
            .ApplicationVersion = versionText,
            .BuildId = versionText & "-development",
            .BuildCommit = String.Empty,
            .SourceModified = True,
            .GeneratedAtUtc = Nothing
        }
    End Function

End Class
