''' <summary>
''' Состояние восстановления файла из хранилища проекта.
''' </summary>
Friend NotInheritable Class ProjectFileRestoration

    ''' <summary>
    ''' Создает состояние восстановления файла.
    ''' </summary>
    ''' <param name="row">Строка таблицы файлов проекта.</param>
    ''' <param name="sourcePath">Временный путь восстановленного файла.</param>
    ''' <param name="storedHash">SHA256 файла из хранилища проекта.</param>
    ''' <param name="actualHash">SHA256 восстановленного временного файла.</param>
    ''' <param name="diagnostic">Диагностика исходного архивного файла.</param>
    Public Sub New(row As DataRow, sourcePath As String, storedHash As String, actualHash As String, diagnostic As DossierFileDiagnosticState)
        ' Row and Diagnostic are stored as passed and may be Nothing; only the string values
        ' are normalized.
        Me.Row = row
        ' Null strings become String.Empty, so SourcePath, StoredHash and ActualHash never
        ' return Nothing.
        Me.SourcePath = If(sourcePath, String.Empty)
        Me.StoredHash = If(storedHash, String.Empty)
        Me.ActualHash = If(actualHash, String.Empty)
        Me.Diagnostic = diagnostic
    End Sub

    ''' <summary>
    ''' Получает строку таблицы файлов проекта.
    ''' </summary>
    Public ReadOnly Property Row As DataRow

    ''' <summary>
    ''' Получает временный путь восстановленного файла.
    ''' </summary>
    Public ReadOnly Property SourcePath As String

    ''' <summary>
    ''' Получает SHA256 файла из хранилища проекта.
    ''' </summary>
    Public ReadOnly Property StoredHash As String

    ''' <summary>
    ''' Получает SHA256 восстановленного временного файла.
    ''' </summary>
    Public ReadOnly Property ActualHash As String

    ''' <summary>
    ''' Получает диагностику исходного архивного файла.
    ''' </summary>
    Public ReadOnly Property Diagnostic As DossierFileDiagnosticState

End Class

''' <summary>
''' Результат выполнения этапа сохранения файлов проекта.
''' </summary>
Friend NotInheritable Class ProjectFileSaveResult

    ''' <summary>
    ''' Получает или задает количество строк в таблице файлов проекта.
    ''' </summary>
    Public Property FileRows As Integer

    ''' <summary>
    ''' Получает или задает количество файлов, уже лежащих в папке проекта.
    ''' </summary>
    Public Property AlreadyPresent As Integer

    ''' <summary>
    ''' Получает или задает количество скопированных файлов.
    ''' </summary>
    Public Property Copied As Integer

    ''' <summary>
    ''' Получает или задает количество отсутствующих исходных файлов.
    ''' </summary>
    Public Property Missing As Integer

    ''' <summary>
    ''' Получает или задает количество проиндексированных папок.
    ''' </summary>
    Public Property IndexedFolders As Integer

    ''' <summary>
    ''' Получает или задает признак отмены этапа.
    ''' </summary>
    Public Property Cancelled As Boolean

End Class

''' <summary>
''' Параметры сохранения файлов проекта.
''' </summary>
Friend NotInheritable Class ProjectFileSaveRequest

    ''' <summary>
    ''' Создает параметры сохранения файлов проекта.
    ''' </summary>
    ''' <param name="tree">Таблица дерева папок проекта.</param>
    ''' <param name="sourceContext">Исходный контекст проекта.</param>
    ''' <param name="targetProjectFolder">Папка сохраненного проекта.</param>
    ''' <param name="maximumSequenceNumber">Максимальный порядковый номер папки проекта.</param>
    ''' <param name="exportAll">Признак последующей полной выгрузки папок и файлов.</param>
    ''' <param name="pathLongPrefix">Префикс длинных путей Windows.</param>
    ''' <param name="callbacks">Коллбеки сохранения файлов.</param>
    Public Sub New(tree As DataTable, sourceContext As ProjectContext, targetProjectFolder As String, maximumSequenceNumber As Integer, exportAll As Boolean, pathLongPrefix As String, callbacks As ProjectFileSaveCallbacks)
        ' Tree and SourceContext are required, so a missing one fails at construction instead
        ' of later in the save.
        If tree Is Nothing Then Throw New ArgumentNullException(NameOf(tree))
        If sourceContext Is Nothing Then Throw New ArgumentNullException(NameOf(sourceContext))
        ' Whitespace-only text is rejected as well as Nothing. The folder is not checked for
        ' existence and is stored exactly as given.
        If String.IsNullOrWhiteSpace(targetProjectFolder) Then Throw New ArgumentException("Папка назначения проекта не может быть пустой.", NameOf(targetProjectFolder))

        Me.Tree = tree
        Me.SourceContext = sourceContext
        Me.TargetProjectFolder = targetProjectFolder
        ' MaximumSequenceNumber is not range-checked, so zero or negative values are stored as
        ' passed.
        Me.MaximumSequenceNumber = maximumSequenceNumber
        Me.ExportAll = exportAll
        ' A null prefix becomes String.Empty, so PathLongPrefix never returns Nothing.
        Me.PathLongPrefix = If(pathLongPrefix, String.Empty)
        ' A null callbacks argument is replaced with a fresh default set whose handlers are
        ' all Nothing. Callbacks itself is never Nothing, but each handler in it may be.
        Me.Callbacks = If(callbacks, New ProjectFileSaveCallbacks())
    End Sub

    ''' <summary>
    ''' Получает таблицу дерева папок проекта.
    ''' </summary>
    Public ReadOnly Property Tree As DataTable

    ''' <summary>
    ''' Получает исходный контекст проекта.
    ''' </summary>
    Public ReadOnly Property SourceContext As ProjectContext

    ''' <summary>
    ''' Получает папку сохраненного проекта.
    ''' </summary>
    Public ReadOnly Property TargetProjectFolder As String

    ''' <summary>
    ''' Получает максимальный порядковый номер папки проекта.
    ''' </summary>
    Public ReadOnly Property MaximumSequenceNumber As Integer

    ''' <summary>
    ''' Получает признак последующей полной выгрузки папок и файлов.
    ''' </summary>
    Public ReadOnly Property ExportAll As Boolean

    ''' <summary>
    ''' Получает префикс длинных путей Windows.
    ''' </summary>
    Public ReadOnly Property PathLongPrefix As String

    ''' <summary>
    ''' Получает коллбеки сохранения файлов.
    ''' </summary>
    Public ReadOnly Property Callbacks As ProjectFileSaveCallbacks

End Class

''' <summary>
''' Коллбеки сохранения файлов проекта.
''' </summary>
Friend NotInheritable Class ProjectFileSaveCallbacks

    ''' <summary>
    ''' Получает или задает обработчик safe checkpoint.
    ''' </summary>
    Public Property Checkpoint As Action

    ''' <summary>
    ''' Получает или задает обработчик обновления цифрового прогресса заголовка.
    ''' </summary>
    Public Property UpdateProgress As Action(Of Integer, Integer)

    ''' <summary>
    ''' Получает или задает обработчик обработки UI-очереди.
    ''' </summary>
    Public Property PumpEvents As Action

    ''' <summary>
    ''' Получает или задает проверку отмены.
    ''' </summary>
    Public Property IsCancellationRequested As Func(Of Boolean)

    ''' <summary>
    ''' Получает или задает получение SHA256 основного файла.
    ''' </summary>
    Public Property ComputePrimaryHash As Func(Of String, String)

    ''' <summary>
    ''' Получает или задает обработчик восстановления отсутствующего исходного файла.
    ''' </summary>
    Public Property HandleRestoredMissingSource As Action(Of ProjectFileRestoration)

    ''' <summary>
    ''' Получает или задает обработчик отсутствующего исходного файла.
    ''' </summary>
    Public Property HandleMissingSource As Action(Of DataRow, String)

    ''' <summary>
    ''' Получает или задает обработчик ошибки копирования исходного файла.
    ''' </summary>
    Public Property HandleCopyFailure As Action(Of DataRow, String, String, Exception)

    ''' <summary>
    ''' Получает или задает разблокировку Word-документа.
    ''' </summary>
    Public Property UnblockWordDocument As Action(Of String)

End Class
