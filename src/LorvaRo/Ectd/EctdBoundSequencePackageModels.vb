' Defines the input for building a bound sequence package and the result that pairs the package
' output with the regulatory pack snapshot it was built against.
Option Strict On
Option Explicit On

Namespace Ectd

    Public NotInheritable Class EctdBoundSequencePackageRequest
        Public Property ProjectFolder As String = String.Empty
        Public Property SequenceId As String = String.Empty
        Public Property DestinationPath As String = String.Empty
        Public Property OutputMode As EctdSequencePackageOutputMode
    End Class

    Public NotInheritable Class EctdBoundSequencePackageResult
        ''' <summary>
        ''' Only code in the same assembly can create a result, and callers get both values
        ''' read-only.
        ''' </summary>
        Friend Sub New(packageResult As EctdSequencePackageResult, pack As EctdRegulatoryPackSnapshot)
            Me._PackageResult = packageResult
            Me._Pack = pack
        End Sub

        Public ReadOnly Property PackageResult As EctdSequencePackageResult
        Public ReadOnly Property Pack As EctdRegulatoryPackSnapshot
    End Class

End Namespace
