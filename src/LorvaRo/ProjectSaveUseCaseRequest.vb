' Bundles everything one user-initiated project save needs: the tree snapshot, file and database
' preparation requests, metadata, sequence records, version text, auxiliary file work, history
' facts and optional protected-sequence work with its callbacks. The constructor rejects
' incomplete combinations up front, so the save pipeline can read the properties without
' re-checking them, and the instance cannot be changed afterwards.
Imports System.Data
Imports System.Collections.Generic
Imports System.Data.SQLite

''' <summary>
''' Полный запрос на пользовательское сохранение, включающий файлы проекта
''' и необходимые сетевому конвейеру прикладные коллбэки.
''' </summary>
Friend NotInheritable Class ProjectSaveUseCaseRequest
    ''' <summary>
    ''' fileSaveRequest and pendingReplacementLinkApplier are never checked for Nothing and may be
    ''' omitted; every other reference argument except the two protected-sequence ones is required.
    ''' </summary>
    Public Sub New(
        tree As DataTable,
        fileSaveRequest As ProjectFileSaveRequest,
        databasePreparationRequest As ProjectSaveDatabasePreparationRequest,
        metadata As ProjectMetadataRecord,
        sequences As IEnumerable(Of ProjectSequenceSaveRecord),
        pendingReplacementLinkApplier As Action(Of SQLiteConnection),
        applicationVersion As String,
        allowDestructiveTreeReduction As Boolean,
        auxiliaryFileRequest As ProjectAuxiliaryFileSaveRequest,
        auxiliaryFileCallbacks As ProjectAuxiliaryFileSaveCallbacks,
        historyFacts As ProjectSaveHistoryFacts,
        Optional protectedSequenceRequest As ProjectProtectedSequenceSaveRequest = Nothing,
        Optional protectedSequenceCallbacks As ProjectProtectedSequenceSaveCallbacks = Nothing)
        If tree Is Nothing Then Throw New ArgumentNullException(NameOf(tree))
        ' When a file request is given, it must hold the very same DataTable instance as tree, so
        ' the file and database steps work on one snapshot; a separate table with identical rows
        ' still fails this check.
        If fileSaveRequest IsNot Nothing AndAlso Not Object.ReferenceEquals(tree, fileSaveRequest.Tree) Then
            Throw New ArgumentException("Файловый конвейер должен сохранять тот же снимок дерева.", NameOf(fileSaveRequest))
        End If
        If databasePreparationRequest Is Nothing Then Throw New ArgumentNullException(NameOf(databasePreparationRequest))
        If metadata Is Nothing Then Throw New ArgumentNullException(NameOf(metadata))
        If sequences Is Nothing Then Throw New ArgumentNullException(NameOf(sequences))
        If String.IsNullOrWhiteSpace(applicationVersion) Then Throw New ArgumentException("Версия приложения обязательна при сохранении.", NameOf(applicationVersion))
        If auxiliaryFileRequest Is Nothing Then Throw New ArgumentNullException(NameOf(auxiliaryFileRequest))
        If auxiliaryFileCallbacks Is Nothing Then Throw New ArgumentNullException(NameOf(auxiliaryFileCallbacks))
        If historyFacts Is Nothing Then Throw New ArgumentNullException(NameOf(historyFacts))
        ' Callbacks are demanded only when a protected request is present, and then RegisterXml,
        ' RollbackXmlRegistration and RefreshTreeSnapshot must each be non-null; without a request
        ' the callbacks are not inspected at all.
        If protectedSequenceRequest IsNot Nothing Then
            If protectedSequenceCallbacks Is Nothing Then Throw New ArgumentNullException(NameOf(protectedSequenceCallbacks))
            If protectedSequenceCallbacks.RegisterXml Is Nothing Then Throw New ArgumentException("Не задана регистрация XML защищенной последовательности в дереве.", NameOf(protectedSequenceCallbacks))
            If protectedSequenceCallbacks.RollbackXmlRegistration Is Nothing Then Throw New ArgumentException("Не задан откат регистрации XML защищенной последовательности.", NameOf(protectedSequenceCallbacks))
            If protectedSequenceCallbacks.RefreshTreeSnapshot Is Nothing Then Throw New ArgumentException("Не задано обновление снимка дерева после регистрации XML.", NameOf(protectedSequenceCallbacks))
        End If
        Me.Tree = tree
        Me.FileSaveRequest = fileSaveRequest
        Me.DatabasePreparationRequest = databasePreparationRequest
        Me.Metadata = metadata
        ' The sequences are enumerated once into a new list, so later changes to the caller's
        ' collection do not reach this request, and a deferred query runs now.
        Me.Sequences = New List(Of ProjectSequenceSaveRecord)(sequences)
        Me.PendingReplacementLinkApplier = pendingReplacementLinkApplier
        Me.ApplicationVersion = applicationVersion
        Me.AllowDestructiveTreeReduction = allowDestructiveTreeReduction
        Me.AuxiliaryFileRequest = auxiliaryFileRequest
        Me.AuxiliaryFileCallbacks = auxiliaryFileCallbacks
        Me.HistoryFacts = historyFacts
        Me.ProtectedSequenceRequest = protectedSequenceRequest
        ' Falls back to an empty callbacks object, so ProtectedSequenceCallbacks is never Nothing
        ' even when ProtectedSequenceRequest is.
        Me.ProtectedSequenceCallbacks = If(protectedSequenceCallbacks, New ProjectProtectedSequenceSaveCallbacks())
    End Sub

    Public ReadOnly Property Tree As DataTable
    Public ReadOnly Property FileSaveRequest As ProjectFileSaveRequest
    Public ReadOnly Property DatabasePreparationRequest As ProjectSaveDatabasePreparationRequest
    Public ReadOnly Property Metadata As ProjectMetadataRecord
    Public ReadOnly Property Sequences As IReadOnlyList(Of ProjectSequenceSaveRecord)
    Public ReadOnly Property PendingReplacementLinkApplier As Action(Of SQLiteConnection)
    Public ReadOnly Property ApplicationVersion As String
    Public ReadOnly Property AllowDestructiveTreeReduction As Boolean
    Public ReadOnly Property AuxiliaryFileRequest As ProjectAuxiliaryFileSaveRequest
    Public ReadOnly Property AuxiliaryFileCallbacks As ProjectAuxiliaryFileSaveCallbacks
    Public ReadOnly Property HistoryFacts As ProjectSaveHistoryFacts
    Public ReadOnly Property ProtectedSequenceRequest As ProjectProtectedSequenceSaveRequest
    Public ReadOnly Property ProtectedSequenceCallbacks As ProjectProtectedSequenceSaveCallbacks
End Class
