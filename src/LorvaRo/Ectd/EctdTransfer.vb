' Two plain data classes carry an eCTD transfer: a source holds a root, a version, and lists of
' documents and warnings, and each document records one file's location, checksum and target. The
' only logic is string defaults and one derived flag.
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.RegularExpressions

Namespace Ectd
    Public NotInheritable Class EctdTransferDocument
        ' Domain package for directly imported eCTD resources. It is not a UI
        ' view model and deliberately does not know about ExplorerItem/TreeView.
        Public Property Title As String = ""
        Public Property FilePath As String = ""
        Public Property SourceXml As String = ""
        Public Property SourceRoot As String = ""
        Public Property Sequence As String = ""
        Public Property Section As String = ""
        Public Property Hint As String = ""
        Public Property Group As String = ""
        Public Property Identity As String = ""
        Public Property IsCurrent As Boolean = True
        Public Property Problem As String = ""
        Public Property Sha256 As String = ""
        Public Property TargetId As String = ""
        Public Property TargetCaption As String = ""
        Public Property Approximate As Boolean

        Public ReadOnly Property CanImport As Boolean
            Get
                ' Both strings start empty, so a new document reports False until both are set; a
                ' path with an empty Sha256 still gives False.
                Return FilePath.Length > 0 AndAlso Sha256.Length > 0
            End Get
        End Property
    End Class

    Public NotInheritable Class EctdTransferSource
        Public Property Root As String = ""
        Public Property Version As String = ""
        ''' <summary>
        ''' Each instance creates its own list and the property has no setter, so callers add to it
        ''' rather than replace it.
        ''' </summary>
        Public ReadOnly Property Documents As New List(Of EctdTransferDocument)
        Public ReadOnly Property Warnings As New List(Of String)
    End Class

End Namespace
