' Holds an immutable description of the open project: its folder, database path, identity,
' recognition country and three flags (open, read-only, access suspended). It also derives the
' read, write, folder and database permissions from those values. Every instance passes through
' the seven-argument constructor, so each value is normalized the same way. A change is made by
' calling one of the With methods, which return a new context and leave the original untouched.
Option Strict On
Option Explicit On

''' <summary>
''' Текущее состояние открытого проекта и его доступности.
''' </summary>
Public NotInheritable Class ProjectContext

    Public Sub New(
        projectFolder As String,
        databasePath As String,
        isReadOnly As Boolean,
        projectId As String,
        recognitionCountryCode As String,
        isOpen As Boolean)
        ' Contexts built with this overload always start with access not suspended.
        Me.New(projectFolder, databasePath, isReadOnly, projectId, recognitionCountryCode, isOpen, False)
    End Sub

    Public Sub New(
        projectFolder As String,
        databasePath As String,
        isReadOnly As Boolean,
        projectId As String,
        recognitionCountryCode As String,
        isOpen As Boolean,
        isAccessSuspended As Boolean)

        ' Null values become empty strings and surrounding spaces are removed. A whitespace-only
        ' folder or path therefore ends up empty, and the Has properties below report it as
        ' absent.
        _ProjectFolder = NormalizeText(projectFolder)
        _DatabasePath = NormalizeText(databasePath)
        _IsReadOnly = isReadOnly
        _ProjectId = NormalizeText(projectId)
        ' The code is upper-cased with the invariant culture, so " ru " and "RU" produce the same
        ' stored value "RU".
        _RecognitionCountryCode = NormalizeText(recognitionCountryCode).ToUpperInvariant()
        _IsOpen = isOpen
        _IsAccessSuspended = isAccessSuspended
    End Sub

    Private ReadOnly _ProjectFolder As String
    Public ReadOnly Property ProjectFolder As String
        Get
            Return _ProjectFolder
        End Get
    End Property

    Private ReadOnly _DatabasePath As String
    Public ReadOnly Property DatabasePath As String
        Get
            Return _DatabasePath
        End Get
    End Property

    Private ReadOnly _IsReadOnly As Boolean
    Public ReadOnly Property IsReadOnly As Boolean
        Get
            Return _IsReadOnly
        End Get
    End Property

    Private ReadOnly _ProjectId As String
    Public ReadOnly Property ProjectId As String
        Get
            Return _ProjectId
        End Get
    End Property

    Private ReadOnly _RecognitionCountryCode As String
    Public ReadOnly Property RecognitionCountryCode As String
        Get
            Return _RecognitionCountryCode
        End Get
    End Property

    Private ReadOnly _IsOpen As Boolean
    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _IsOpen
        End Get
    End Property

    Private ReadOnly _IsAccessSuspended As Boolean
    Public ReadOnly Property IsAccessSuspended As Boolean
        Get
            Return _IsAccessSuspended
        End Get
    End Property

    ''' <summary>
    ''' This is true only for a folder that still has text after trimming. Nothing and "  " both
    ''' give False.
    ''' </summary>
    Public ReadOnly Property HasProjectFolder As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(ProjectFolder)
        End Get
    End Property

    Public ReadOnly Property HasDatabasePath As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(DatabasePath)
        End Get
    End Property

    ''' <summary>
    ''' Reading needs only an open, non-suspended project. The read-only flag does not affect it.
    ''' </summary>
    Public ReadOnly Property CanReadProject As Boolean
        Get
            Return IsOpen AndAlso Not IsAccessSuspended
        End Get
    End Property

    ''' <summary>
    ''' Writing needs all three conditions. For example, an open, writable project that is suspended
    ''' gives False until WithAccessSuspended(False) produces a new context.
    ''' </summary>
    Public ReadOnly Property CanWriteProject As Boolean
        Get
            Return IsOpen AndAlso Not IsReadOnly AndAlso Not IsAccessSuspended
        End Get
    End Property

    ''' <summary>
    ''' This also requires a non-empty folder, so an open project without a folder cannot use one.
    ''' </summary>
    Public ReadOnly Property CanUseProjectFolder As Boolean
        Get
            Return IsOpen AndAlso HasProjectFolder AndAlso Not IsAccessSuspended
        End Get
    End Property

    Public ReadOnly Property CanUseProjectDatabase As Boolean
        Get
            Return IsOpen AndAlso HasDatabasePath AndAlso Not IsAccessSuspended
        End Get
    End Property

    ''' <summary>
    ''' Each With method passes the current values of the other fields to the full constructor. New
    ''' arguments are trimmed and upper-cased exactly as at construction.
    ''' </summary>
    Public Function WithProjectLocation(projectFolder As String, databasePath As String) As ProjectContext
        Return New ProjectContext(projectFolder, databasePath, IsReadOnly, ProjectId, RecognitionCountryCode, IsOpen, IsAccessSuspended)
    End Function

    Public Function WithProjectIdentity(projectId As String, recognitionCountryCode As String) As ProjectContext
        Return New ProjectContext(ProjectFolder, DatabasePath, IsReadOnly, projectId, recognitionCountryCode, IsOpen, IsAccessSuspended)
    End Function

    Public Function WithOpenState(isOpen As Boolean) As ProjectContext
        Return New ProjectContext(ProjectFolder, DatabasePath, IsReadOnly, ProjectId, RecognitionCountryCode, isOpen, IsAccessSuspended)
    End Function

    Public Function WithReadOnlyState(isReadOnly As Boolean) As ProjectContext
        Return New ProjectContext(ProjectFolder, DatabasePath, isReadOnly, ProjectId, RecognitionCountryCode, IsOpen, IsAccessSuspended)
    End Function

    Public Function WithAccessSuspended(suspended As Boolean) As ProjectContext
        Return New ProjectContext(ProjectFolder, DatabasePath, IsReadOnly, ProjectId, RecognitionCountryCode, IsOpen, suspended)
    End Function

    ''' <summary>
    ''' Maps Nothing to an empty string before trimming, so callers never receive Nothing from the
    ''' string properties.
    ''' </summary>
    Private Shared Function NormalizeText(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

End Class
