' Packs a regulatory XML file and the files it refers to into one ZIP. It loads the XML, finds the
' file-path entries and maps each path through pathMapping to its path inside the archive. In the
' same pass it rewrites those element values and locates each source file on disk. Only after all
' paths are checked does it create the ZIP, so a path missing from the mapping throws before any
' output file is created or overwritten. The archive then gets the modified in-memory XML at its
' root followed by each queued file. An optional callback receives progress snapshots throughout.
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Xml.Linq

''' <summary>
''' A new instance is built for each report, so a callback may keep it; counts are never negative
''' and Detail is never Nothing.
''' </summary>
Public Class XmlZipArchiveProgressInfo


    Public Property Stage As String

    Public Property CurrentCount As Integer
    Public Property TotalCount As Integer


    Public Property Detail As String

End Class

Public Class XmlToZipArchiver

    ''' <summary>
    ''' withoutfiles checks only that every path is in pathMapping: it neither rewrites paths nor
    ''' packs files, so the ZIP holds the XML alone. throwOnMissingFiles turns missing-file warnings
    ''' into FileNotFoundException.
    ''' </summary>
    Public Sub CreateArchiveWithModifiedXml(inputXmlPath As String, outputZipPath As String, basePath As String, pathMapping As Dictionary(Of String, String), Optional withoutfiles As Boolean = False, Optional progress As Action(Of XmlZipArchiveProgressInfo) = Nothing, Optional throwOnMissingFiles As Boolean = False)
        ' --- Проверки входных параметров ---
        Dim detectedSchemaIndex = RegulatoryXmlSchemaCatalog.DetectSchemaIndex(inputXmlPath)
        ' A negative index means the root namespace matches no catalog entry; the namespaces below
        ' then come from the detected schema, so files of either schema version are processed.
        If detectedSchemaIndex < 0 Then Throw New InvalidDataException("Unsupported regulatory XML schema namespace.")
        Dim hccdoNs As XNamespace = RegulatoryXmlSchemaCatalog.GetHealthComplexNamespace(detectedSchemaIndex)
        Dim hcsdoNs As XNamespace = RegulatoryXmlSchemaCatalog.GetHealthSimpleNamespace(detectedSchemaIndex)
        If String.IsNullOrWhiteSpace(inputXmlPath) Then
            Throw New ArgumentNullException(NameOf(inputXmlPath))
        End If
        If String.IsNullOrWhiteSpace(outputZipPath) Then
            Throw New ArgumentNullException(NameOf(outputZipPath))
        End If
        If pathMapping Is Nothing Then
            Throw New ArgumentNullException(NameOf(pathMapping))
        End If
        If Not File.Exists(inputXmlPath) Then
            Throw New FileNotFoundException($"Исходный XML-файл не найден: '{inputXmlPath}'")
        End If

        Dim outputDirectory = Path.GetDirectoryName(outputZipPath)
        If Not String.IsNullOrEmpty(outputDirectory) AndAlso Not Directory.Exists(outputDirectory) Then
            Directory.CreateDirectory(outputDirectory)
        End If

        Try
            Dim xdoc = XDocument.Load(inputXmlPath)
            ' Only elements whose DrugAttributeKindEnumCode is "05" are treated as file paths.
            ' CType of a missing attribute yields Nothing, so elements without it are left out.
            Dim pathElements = xdoc.Descendants(hcsdoNs + "DrugAttributeEnumText").Where(Function(el) CType(el.Attribute("DrugAttributeKindEnumCode"), String) = "05").ToList()

            Dim filesToAdd As New List(Of Tuple(Of String, String))()
            ReportProgress(progress, "подготовка файлов", 0, pathElements.Count, "поиск файлов для архива")
            Dim sourceIndex As Integer = 0
            For Each pathElement In pathElements
                Dim originalPath As String = pathElement.Value?.Trim()
                sourceIndex += 1
                ReportProgress(progress, "подготовка файлов", sourceIndex, pathElements.Count, GetProgressFileName(originalPath))

                If String.IsNullOrWhiteSpace(originalPath) Then
                    ReportProgress(progress, "предупреждение", sourceIndex, pathElements.Count, $"Найден пустой путь в элементе {pathElement.Name}, пропуск.")
                    Continue For
                End If

                ' Ищем относительный путь в словаре pathMapping
                Dim zipPath As String = String.Empty
                ' Lookup uses the trimmed path and whatever comparer the caller's dictionary has;
                ' an unmapped path raises KeyNotFoundException, which the outer handler wraps.
                If pathMapping.TryGetValue(originalPath, zipPath) Then
                    ' Нормализуем путь в архиве — используем /
                    zipPath = zipPath.Replace("\"c, "/"c)
                    If Not withoutfiles And Not String.IsNullOrEmpty(zipPath) Then
                        pathElement.Value = zipPath
                        ReportProgress(progress, "подготовка файлов", sourceIndex, pathElements.Count, $"Путь '{GetProgressFileName(originalPath)}' подготовлен для архива.")
                    End If


                    ' --- Универсальный способ определения абсолютного пути для чтения файла ---
                    Dim sourceFilePath As String
                    ' relativeOriginal loses all leading slashes before the next line changes
                    ' originalPath. A single leading backslash is dropped so that "\docs\a.pdf" is
                    ' not rooted and resolves under basePath, while a "\\" UNC path stays rooted
                    ' and is used as it is.
                    Dim relativeOriginal = originalPath.TrimStart("\"c, "/"c)
                    If originalPath IsNot Nothing AndAlso Not originalPath.StartsWith("\\") AndAlso originalPath.StartsWith("\") Then originalPath = originalPath.Substring(1)
                    If Path.IsPathRooted(originalPath) Then
                        ' Абсолютный путь — работаем с ним
                        sourceFilePath = originalPath
                    Else
                        ' Относительный путь — только если есть папка проекта
                        If Not String.IsNullOrWhiteSpace(basePath) Then
                            sourceFilePath = FileSystemPath.ResolveStoredPath(basePath, relativeOriginal)
                        Else
                            ' Without basePath a relative path can only fail or be skipped with a
                            ' warning; it fails only when files are being packed and
                            ' throwOnMissingFiles is set.
                            If throwOnMissingFiles AndAlso Not withoutfiles Then Throw New FileNotFoundException($"Для относительного пути '{originalPath}' не задана папка проекта.")
                            ReportProgress(progress, "предупреждение", sourceIndex, pathElements.Count, $"Для относительного пути '{originalPath}' не задана папка проекта. Файл не будет добавлен.")
                            Continue For
                        End If
                    End If
                    ' --- проверяем наличие физического файла и добавляем только если он найден ---
                    If Not withoutfiles AndAlso Not File.Exists(sourceFilePath) Then
                        If throwOnMissingFiles Then Throw New FileNotFoundException($"Файл проекта не найден: '{sourceFilePath}'.", sourceFilePath)
                        ReportProgress(progress, "предупреждение", sourceIndex, pathElements.Count, $"Исходный файл '{sourceFilePath}' не найден. Файл не будет добавлен.")
                    ElseIf Not withoutfiles Then
                        ' Even a mapping to an empty zip path is queued here; the check in the
                        ' write loop skips it.
                        filesToAdd.Add(Tuple.Create(sourceFilePath, zipPath))
                    End If
                Else
                    ' Путь в XML не найден в словаре — это ошибка.
                    Throw New KeyNotFoundException($"Путь '{originalPath}' из XML не найден в предоставленном словаре `pathMapping`.")
                End If
            Next


            Dim totalFileCount = filesToAdd.Count
            ReportProgress(progress, "формирование ZIP", 0, totalFileCount, "запись XML")
            ' FileMode.Create replaces any existing archive at this path.
            Using zipStream As New FileStream(outputZipPath, FileMode.Create)
                Using archive As New ZipArchive(zipStream, ZipArchiveMode.Create)

                    ' 1. Добавляем XML-документ в архив
                    Dim xmlFileName = Path.GetFileName(inputXmlPath)
                    ' The XML entry takes the input file's name at the archive root and is written
                    ' from xdoc, so it holds the rewritten paths and not the file on disk.
                    Dim xmlEntry = archive.CreateEntry(xmlFileName, CompressionLevel.Optimal)
                    Using entryStream = xmlEntry.Open()
                        Using entryWriter As New StreamWriter(entryStream, System.Text.Encoding.UTF8)
                            xdoc.Save(entryWriter)
                        End Using
                    End Using
                    ReportProgress(progress, "формирование ZIP", 0, totalFileCount, xmlFileName)

                    ' 2. Добавляем все фактические файлы (которые найдены на диске)
                    Dim fileIndex As Integer = 0
                    For Each fileEntry In filesToAdd
                        Dim sourcePath = fileEntry.Item1
                        Dim zipEntryPath = fileEntry.Item2 ' Относительный путь для архива

                        ' zipEntryPath должен быть непустой (т.к. мы проверили, что путь есть в словаре),
                        ' но добавим проверку на всякий случай.
                        If Not String.IsNullOrEmpty(zipEntryPath) Then
                            ' Progress is reported before and after each file, so three files
                            ' report 0,1 then 1,2 then 2,3 against a total of 3.
                            ReportProgress(progress, "формирование ZIP", fileIndex, totalFileCount, GetProgressFileName(sourcePath))
                            archive.CreateEntryFromFile(sourcePath, zipEntryPath)
                            fileIndex += 1
                            ReportProgress(progress, "формирование ZIP", fileIndex, totalFileCount, GetProgressFileName(sourcePath))
                        End If
                    Next

                End Using
            End Using
            ReportProgress(progress, "формирование ZIP завершено", totalFileCount, totalFileCount, Path.GetFileName(outputZipPath))
        Catch ex As Exception When TypeOf ex Is OperationCanceledException OrElse TypeOf ex Is FileNotFoundException
            Throw
        Catch ex As Exception
            Throw New Exception($"Ошибка при создании ZIP-архива из XML '{inputXmlPath}': {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing without a callback; negative counts are clamped to 0 and a Nothing detail
    ''' becomes "".
    ''' </summary>
    Private Shared Sub ReportProgress(progress As Action(Of XmlZipArchiveProgressInfo), stage As String, currentCount As Integer, totalCount As Integer, detail As String)
        If progress Is Nothing Then Return
        progress(New XmlZipArchiveProgressInfo() With {
            .Stage = stage,
            .CurrentCount = Math.Max(0, currentCount),
            .TotalCount = Math.Max(0, totalCount),
            .Detail = If(detail, "")
        })
    End Sub

    ''' <summary>
    ''' Shows only the file name. The full value is returned when the name is blank, as for a path
    ''' ending in a separator, or when GetFileName throws.
    ''' </summary>
    Private Shared Function GetProgressFileName(pathValue As String) As String
        If String.IsNullOrWhiteSpace(pathValue) Then Return ""
        Try
            Dim fileName = Path.GetFileName(pathValue)
            If Not String.IsNullOrWhiteSpace(fileName) Then Return fileName
        Catch
        End Try
        Return pathValue
    End Function
End Class
