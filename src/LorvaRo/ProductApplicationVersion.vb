' Turns a Version into a display string and orders versions, with one specific version remapped
' before any comparison. The class is a shared-only helper because its private constructor blocks
' instances.
Option Strict On
Option Explicit On

Imports System
Imports System.Globalization

Public NotInheritable Class ProductApplicationVersion

    Private Sub New()
    End Sub

    Public Shared Function GetDisplayVersion(ByVal version As Version) As String
        If version Is Nothing Then
            Throw New ArgumentNullException(NameOf(version))
        End If

        If version.Major = 0 AndAlso version.Minor = 0 AndAlso version.Build >= 0 Then
            Return version.Build.ToString(CultureInfo.InvariantCulture) _
                & If(version.Revision >= 0, "." & version.Revision.ToString(CultureInfo.InvariantCulture), "")
        End If

        If version.Major = 0 AndAlso version.Revision >= 0 Then
            Return String.Join(".", version.Minor, version.Build, version.Revision)
        End If

        Return version.ToString(3)
    End Function

    Public Shared Function NormalizeForComparison(ByVal version As Version) As Version
        ' Only this exact version is remapped, so it sorts below 1.0.0.0. All other versions pass
        ' through unchanged.
        If version = New Version(17, 4, 1, 0) Then
            Return New Version(0, 17, 4, 1)
        End If

        Return version
    End Function

    Public Shared Function Compare(ByVal left As Version, ByVal right As Version) As Integer
        Return NormalizeForComparison(left).CompareTo(NormalizeForComparison(right))
    End Function

End Class
