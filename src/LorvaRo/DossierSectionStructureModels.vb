' Holds a read-only snapshot of one dossier structure section, plus two plain property bags: one
' for a structure change and one for a template match result. DossierStructureSection copies its
' identifier, parent, name, number, document code, state and origin out of a data row once, in its
' constructor, through DossierStructureEditSession.TextOf. The path and file count come from the
' caller instead. None of the section's values can change afterwards. DossierStructureChange and
' DossierStructureTemplateMatch hold no logic, and any caller may set their values freely.
Imports System
Imports System.Data
Imports System.Data.SQLite
Imports System.Text.Json.Serialization

Public NotInheritable Class DossierStructureSection
    Private ReadOnly _Id As String
    Private ReadOnly _ParentId As String
    Private ReadOnly _Name As String
    Private ReadOnly _Number As String
    Private ReadOnly _DocumentCode As String
    Private ReadOnly _Path As String
    Private ReadOnly _FileCount As Integer
    Private ReadOnly _State As DossierSectionStructureState
    Private ReadOnly _Origin As DossierSectionStructureOrigin
    ''' <summary>
    ''' Only code in the same assembly can build a section. It must pass in a path and file count it
    ''' has already worked out, and the row supplies every other field by column name.
    ''' </summary>
    Friend Sub New(ByVal row As DataRow,
                   ByVal path As String,
                   ByVal fileCount As Integer)
        ' The identifier comes from the column named "18", and the number and document code come
        ' from the columns named "0" and "1". Renaming any of these columns changes which value
        ' lands in which field.
        _Id = DossierStructureEditSession.TextOf(row, "18")
        _ParentId = DossierStructureEditSession.TextOf(row, "MainNodeID")
        _Name = DossierStructureEditSession.TextOf(row, "Text")
        _Number = DossierStructureEditSession.TextOf(row, "0")
        _DocumentCode = DossierStructureEditSession.TextOf(row, "1")
        _Path = path
        _FileCount = fileCount
        ' State and origin are stored in the row as text and turned into their enum types here, so
        ' each section resolves them once rather than on every property read.
        _State = DossierSectionStructurePersistence.ResolveState(
            DossierStructureEditSession.TextOf(row, "DossierSectionStructureState"))
        _Origin = DossierSectionStructurePersistence.ResolveOrigin(
            DossierStructureEditSession.TextOf(row, "DossierSectionStructureOrigin"))
    End Sub
    Public ReadOnly Property Id As String
        Get
            Return _Id
        End Get
    End Property
    Public ReadOnly Property ParentId As String
        Get
            Return _ParentId
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    Public ReadOnly Property Number As String
        Get
            Return _Number
        End Get
    End Property
    Public ReadOnly Property DocumentCode As String
        Get
            Return _DocumentCode
        End Get
    End Property
    Public ReadOnly Property Path As String
        Get
            Return _Path
        End Get
    End Property
    Public ReadOnly Property FileCount As Integer
        Get
            Return _FileCount
        End Get
    End Property
    Public ReadOnly Property State As DossierSectionStructureState
        Get
            Return _State
        End Get
    End Property
    Public ReadOnly Property Origin As DossierSectionStructureOrigin
        Get
            Return _Origin
        End Get
    End Property
End Class
Public NotInheritable Class DossierStructureChange
    Public Property NodeId As String
    Public Property Path As String
    Public Property Kind As String
    Public Property BeforeState As String
    Public Property AfterState As String
    ''' <summary>
    ''' These are nullable, so either side of the accepts-files flag can be left as Nothing instead
    ''' of being forced to True or False.
    ''' </summary>
    Public Property BeforeAcceptsFiles As Boolean?
    Public Property AfterAcceptsFiles As Boolean?
End Class
Public NotInheritable Class DossierStructureTemplateMatch
    Public Property Status As String
    Public Property SectionId As String
    Public Property ParentId As String
    Public Property ErrorKey As String
End Class
