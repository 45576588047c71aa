' Immutable outcome of a Module 1 write, with every value set once by the assembly-internal
' constructor.
Imports System.Collections.ObjectModel

Namespace Ectd
    Friend NotInheritable Class EctdEuModule1WriteResult
        Friend Sub New(relativePath As String, md5 As String, backboneLeafId As String, documentPaths As IEnumerable(Of String))
            _RelativePath = relativePath
            _Md5 = md5
            _BackboneLeafId = backboneLeafId
            ' ToList copies the paths, so later changes to the caller's sequence don't show here,
            ' and a Nothing argument throws ArgumentNullException.
            _DocumentPaths = New ReadOnlyCollection(Of String)(documentPaths.ToList())
        End Sub

        Public ReadOnly Property RelativePath As String
        Public ReadOnly Property Md5 As String
        Public ReadOnly Property BackboneLeafId As String
        Public ReadOnly Property DocumentPaths As IReadOnlyList(Of String)
    End Class
End Namespace
