''' <summary>
''' Plain data holders with no behaviour: a document groups a version number, a project name, icon
''' strings keyed by integer, key/label fields, nodes and sequences, and every member is a
''' read-write auto-property.
''' </summary>
Public NotInheritable Class DossierHtmlDocument
    Public Property Version As Integer = 1

    Public Property ProjectName As String = ""

    Public Property Icons As New Dictionary(Of Integer, String)()

    Public Property Fields As New List(Of DossierHtmlField)()

    Public Property Nodes As New List(Of DossierHtmlNode)()

    Public Property Sequences As New List(Of DossierHtmlSequence)()

    Public Property OmitEmptyDetails As Boolean
End Class

Public NotInheritable Class DossierHtmlField
    Public Property Key As String

    Public Property Label As String
End Class

Public NotInheritable Class DossierHtmlNode
    Public Property Id As String

    Public Property ParentId As String

    Public Property Title As String

    Public Property ImageIndex As Integer

    Public Property Href As String

    ''' <summary>
    ''' Details, NextList and PrevList have no initializer, so they stay Nothing until assigned,
    ''' unlike the document's own collections, which start empty.
    ''' </summary>
    Public Property Details As List(Of String)

    Public Property Sequence As String

    Public Property ExcludeSequence As String

    Public Property Status As String

    Public Property NextList As List(Of String)

    Public Property PrevList As List(Of String)
End Class

Public NotInheritable Class DossierHtmlSequence
    ''' <summary>
    ''' Every text property starts as an empty string rather than Nothing, and the file counts start
    ''' at zero.
    ''' </summary>
    Public Property Number As String = ""

    Public Property Country As String = ""

    Public Property Protection As String = ""

    Public Property AppliedDate As String = ""

    Public Property DecisionDate As String = ""

    Public Property Approved As String = ""

    Public Property AppType As String = ""

    Public Property Note As String = ""

    ''' <summary>
    ''' TotalFiles is stored separately and not computed from M1Files through M5Files, so nothing
    ''' here keeps it equal to their sum.
    ''' </summary>
    Public Property TotalFiles As Integer

    Public Property M1Files As Integer

    Public Property M2Files As Integer

    Public Property M3Files As Integer

    Public Property M4Files As Integer

    Public Property M5Files As Integer

    Public Property Guids As New List(Of String)()
End Class
