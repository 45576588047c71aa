' Writes a dossier review run to disk in one of three formats: an HTML report, an Excel workbook
' with four sheets, or a Word draft. Each public export first validates the run and the target
' path, makes sure the parent directory exists before writing, and returns the path it was given.
' The run's requirements, findings, evidence and document list feed all three formats through
' shared private helpers for HTML encoding, evidence formatting, worksheet styling and Word
' paragraphs. The helpers keep no state between calls.
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Public NotInheritable Class DossierReviewExportService
    ''' <summary>
    ''' The whole page is built in memory and written in one call at the end. Every run-supplied
    ''' value passes through H before it is placed in markup.
    ''' </summary>
    Public Function ExportHtml(run As DossierReviewRun, destinationPath As String) As String
        ValidateExportArguments(run, destinationPath)
        Dim builder = New StringBuilder()
        builder.AppendLine("<!doctype html><html lang='ru'><head><meta charset='utf-8'>")
        builder.AppendLine("<title>Отчёт AI-проверки досье</title>")
        builder.AppendLine("<style>body{font:14px Segoe UI,Arial,sans-serif;color:#243447;margin:28px}h1,h2{color:#173f5f}table{border-collapse:collapse;width:100%;margin:12px 0 24px}th,td{border:1px solid #ccd6e0;padding:7px;vertical-align:top}th{background:#edf4fa}.critical{background:#fde8e7}.major{background:#fff4d6}.information{background:#eef6ff}.meta{color:#566573}.quote{white-space:pre-wrap;background:#f7f9fb;padding:6px}.draft{white-space:pre-wrap;border:1px solid #ccd6e0;padding:12px}</style>")
        builder.AppendLine("</head><body>")
        builder.AppendLine("<h1>Отчёт AI-проверки досье</h1>")
        ' The model line shows ResolvedModel when it is not blank and falls back to Model. The
        ' XLSX export lists the two values on separate rows.
        builder.AppendLine($"<p class='meta'>Тип: {H(run.ReviewTypeDisplayName)}<br>Область: {H(run.Scope.DisplayName)}<br>Статус: {H(run.Status)}<br>Снимок: {H(run.ScopeSnapshotHash)}<br>Провайдер: {H(run.Provider)}<br>Адрес: {H(run.ProviderEndpoint)}<br>Модель: {H(FirstNonEmpty(run.ResolvedModel, run.Model))}</p>")
        builder.AppendLine($"<h2>Итог</h2><p>{H(run.Summary)}</p>")
        ' Encoding runs first and the line-break replacement second, so the inserted <br> tags are
        ' not escaped. Only Environment.NewLine sequences become breaks.
        builder.AppendLine($"<p>{H(run.ReadinessSummary).Replace(Environment.NewLine, "<br>")}</p>")

        builder.AppendLine("<h2>Требования</h2><table><thead><tr><th>ID</th><th>Требование</th><th>Статус</th><th>Ответ</th><th>Не хватает</th><th>Доказательства</th></tr></thead><tbody>")
        For Each requirement In run.Requirements
            builder.AppendLine($"<tr><td>{H(requirement.RequirementId)}</td><td>{H(requirement.Text)}</td><td>{H(requirement.Status)}</td><td>{H(requirement.AnswerSummary)}</td><td>{H(requirement.MissingMaterials)}</td><td>{BuildEvidenceHtml(requirement.Evidence)}</td></tr>")
        Next
        builder.AppendLine("</tbody></table>")

        builder.AppendLine("<h2>Замечания</h2><table><thead><tr><th>Критичность</th><th>Состояние</th><th>Объект</th><th>Описание</th><th>Действие</th><th>Доказательства</th></tr></thead><tbody>")
        For Each finding In run.Findings
            ' The severity value doubles as the row's CSS class, so the values critical, major and
            ' information pick up the matching background colours from the style block. Any other
            ' severity gets no colour. H escapes quotes, so the value cannot break out of the
            ' single-quoted attribute.
            builder.AppendLine($"<tr class='{H(finding.Severity)}'><td>{H(finding.Severity)}</td><td>{H(finding.Decision.State)}<br>{H(finding.TechnicalState)}</td><td>{H(finding.ObjectName)}</td><td>{H(finding.Description)}</td><td>{H(finding.Recommendation)}</td><td>{BuildEvidenceHtml(finding.Evidence)}</td></tr>")
        Next
        builder.AppendLine("</tbody></table>")

        builder.AppendLine("<h2>Фактически обработанные материалы</h2><table><thead><tr><th>Документ</th><th>Раздел</th><th>Статус</th><th>Текст</th><th>Качество</th><th>Обработка</th><th>Комментарий</th></tr></thead><tbody>")
        For Each item In run.Documents
            ' Searchable is shown as a ready/not-ready label. The comment cell prefers
            ' AnalysisMessage and uses SkipReason only when the message is blank.
            builder.AppendLine($"<tr><td>{H(item.FileName)}</td><td>{H(item.DossierPath)}</td><td>{H(item.StatusSystemCode)}</td><td>{If(item.Searchable, "готов", "не готов")}</td><td>{H(item.RecognitionQualityLabel)}</td><td>{H(item.AnalysisState)}</td><td>{H(FirstNonEmpty(item.AnalysisMessage, item.SkipReason))}</td></tr>")
        Next
        builder.AppendLine("</tbody></table>")

        ' The draft section is omitted entirely when the draft text is null or whitespace. The
        ' closing disclaimer below is always written.
        If Not String.IsNullOrWhiteSpace(run.DraftText) Then
            builder.AppendLine($"<h2>Черновик</h2><div class='draft'>{H(run.DraftText)}</div>")
        End If
        builder.AppendLine("<p class='meta'>Материал подготовлен ИИ и должен быть проверен ответственным специалистом. Проект досье автоматически не изменялся.</p>")
        builder.AppendLine("</body></html>")

        ' The directory is created only after the page has been built, so a failure while building
        ' leaves nothing on disk.
        EnsureParentDirectory(destinationPath)
        ' UTF-8 without a byte-order mark, consistent with the charset declared in the page head.
        System.IO.File.WriteAllText(destinationPath, builder.ToString(), New UTF8Encoding(False))
        Return destinationPath
    End Function

    Public Function ExportXlsx(run As DossierReviewRun, destinationPath As String) As String
        ValidateExportArguments(run, destinationPath)
        ' Unlike the HTML export, the directory is created before the workbook is built, because
        ' SaveAs writes straight to the path.
        EnsureParentDirectory(destinationPath)
        Using workbook = New XLWorkbook()
            Dim summary = workbook.Worksheets.Add("Итог")
            summary.Cell(1, 1).Value = "Параметр"
            summary.Cell(1, 2).Value = "Значение"
            ' Parameter/value pairs for the summary sheet. Row 1 holds the headers, so the eleven
            ' pairs fill rows 2 to 12.
            Dim items = New (String, String)() {
                ("Тип проверки", run.ReviewTypeDisplayName),
                ("Область", run.Scope.DisplayName),
                ("Статус", run.Status),
                ("Модель", run.Model),
                ("Фактическая модель", run.ResolvedModel),
                ("Провайдер", run.Provider),
                ("Адрес провайдера", run.ProviderEndpoint),
                ("Версия чек-листа", run.ChecklistVersion),
                ("Снимок области", run.ScopeSnapshotHash),
                ("Итог", run.Summary),
                ("Готовность", run.ReadinessSummary)
            }
            ' Index 0 maps to row 2, just below the header row.
            For index = 0 To items.Length - 1
                summary.Cell(index + 2, 1).Value = items(index).Item1
                summary.Cell(index + 2, 2).Value = items(index).Item2
            Next
            ' Formatting must follow the data, because column sizing, wrapping and the auto-filter
            ' all act on the cells already in use.
            FormatWorksheet(summary)

            Dim requirements = workbook.Worksheets.Add("Требования")
            Dim requirementHeaders = {"ID", "Требование", "Статус", "Ответ", "Недостающие материалы", "Доказательства"}
            WriteHeaders(requirements, requirementHeaders)
            ' Data rows start at 2 because WriteHeaders fills row 1. The same pattern is used for
            ' the findings and materials sheets.
            Dim requirementRow = 2
            For Each item In run.Requirements
                requirements.Cell(requirementRow, 1).Value = item.RequirementId
                requirements.Cell(requirementRow, 2).Value = item.Text
                requirements.Cell(requirementRow, 3).Value = item.Status
                requirements.Cell(requirementRow, 4).Value = item.AnswerSummary
                requirements.Cell(requirementRow, 5).Value = item.MissingMaterials
                ' Multiple evidence items become newline-separated lines inside a single cell,
                ' which the wrap setting in FormatWorksheet makes readable.
                requirements.Cell(requirementRow, 6).Value = BuildEvidenceText(item.Evidence)
                requirementRow += 1
            Next
            FormatWorksheet(requirements)

            Dim findings = workbook.Worksheets.Add("Замечания")
            Dim findingHeaders = {"FindingId", "Проверка", "Источник", "Критичность", "Состояние", "Техническое состояние", "Объект", "Описание", "Рекомендация", "Уверенность", "Комментарий", "Доказательства"}
            WriteHeaders(findings, findingHeaders)
            Dim findingRow = 2
            For Each item In run.Findings
                findings.Cell(findingRow, 1).Value = item.FindingId
                findings.Cell(findingRow, 2).Value = item.CheckId
                findings.Cell(findingRow, 3).Value = item.Detector
                findings.Cell(findingRow, 4).Value = item.Severity
                findings.Cell(findingRow, 5).Value = item.Decision.State
                findings.Cell(findingRow, 6).Value = item.TechnicalState
                findings.Cell(findingRow, 7).Value = item.ObjectName
                findings.Cell(findingRow, 8).Value = item.Description
                findings.Cell(findingRow, 9).Value = item.Recommendation
                findings.Cell(findingRow, 10).Value = item.Confidence
                findings.Cell(findingRow, 11).Value = item.Decision.Comment
                findings.Cell(findingRow, 12).Value = BuildEvidenceText(item.Evidence)
                findingRow += 1
            Next
            FormatWorksheet(findings)

            Dim materials = workbook.Worksheets.Add("Материалы")
            ' Unlike the HTML table, this sheet lists every document with its identifiers, hash
            ' and Included flag.
            Dim materialHeaders = {"Включён", "NodeId", "Документ", "Путь досье", "Раздел", "Код", "Статус", "Последовательность", "Hash", "Текст", "Качество", "Состояние анализа", "Комментарий"}
            WriteHeaders(materials, materialHeaders)
            Dim materialRow = 2
            For Each item In run.Documents
                materials.Cell(materialRow, 1).Value = item.Included
                materials.Cell(materialRow, 2).Value = item.NodeId
                materials.Cell(materialRow, 3).Value = item.FileName
                materials.Cell(materialRow, 4).Value = item.DossierPath
                materials.Cell(materialRow, 5).Value = item.SectionNumber
                materials.Cell(materialRow, 6).Value = item.DocumentCode
                materials.Cell(materialRow, 7).Value = item.StatusSystemCode
                materials.Cell(materialRow, 8).Value = item.SequenceIn
                materials.Cell(materialRow, 9).Value = item.FileHash
                materials.Cell(materialRow, 10).Value = If(item.Searchable, "Готов", "Не готов")
                materials.Cell(materialRow, 11).Value = item.RecognitionQualityLabel
                materials.Cell(materialRow, 12).Value = item.AnalysisState
                materials.Cell(materialRow, 13).Value = FirstNonEmpty(item.AnalysisMessage, item.SkipReason)
                materialRow += 1
            Next
            FormatWorksheet(materials)
            ' Saved inside the Using block so the workbook is written before it is disposed.
            workbook.SaveAs(destinationPath)
        End Using
        Return destinationPath
    End Function

    Public Function ExportDraftDocx(run As DossierReviewRun, destinationPath As String) As String
        ValidateExportArguments(run, destinationPath)
        EnsureParentDirectory(destinationPath)
        ' The package is disposed at the end of the Using block, after the document has been
        ' saved.
        Using document = WordprocessingDocument.Create(destinationPath, WordprocessingDocumentType.Document)
            Dim mainPart = document.AddMainDocumentPart()
            ' The document needs a Body before any paragraphs can be appended to it.
            mainPart.Document = New Document(New Body())
            Dim body = mainPart.Document.Body
            body.Append(CreateParagraph("ЧЕРНОВИК — ТРЕБУЕТ ПРОВЕРКИ СПЕЦИАЛИСТОМ", True, 14))
            body.Append(CreateParagraph(run.ReviewTypeDisplayName, True, 16))
            body.Append(CreateParagraph($"Область: {run.Scope.DisplayName}", False, 10))
            body.Append(CreateParagraph($"Снимок источников: {run.ScopeSnapshotHash}", False, 9))
            body.Append(CreateParagraph("", False, 10))
            ' Carriage returns are removed before splitting on line feeds, so "a\r\nb" becomes two
            ' paragraphs, "a" and "b". A null draft yields one empty paragraph.
            For Each line In (If(run.DraftText, "")).Replace(ChrW(13), "").Split(ChrW(10))
                body.Append(CreateParagraph(line, False, 11))
            Next
            body.Append(CreateParagraph("", False, 10))
            body.Append(CreateParagraph("Фактически использованные источники", True, 12))
            ' A source counts as actually used only when it is included and its AnalysisState
            ' equals "analyzed", ignoring case.
            Dim sources = run.Documents.Where(Function(item) item.Included AndAlso String.Equals(item.AnalysisState, "analyzed", StringComparison.OrdinalIgnoreCase)).ToList()
            ' When no document qualifies, a notice is written instead, so the section never
            ' appears empty.
            If sources.Count = 0 Then
                body.Append(CreateParagraph("По журналу анализа нельзя подтвердить чтение отдельных документов.", False, 9))
            End If
            For Each item In sources
                body.Append(CreateParagraph($"• {item.FileName} | {item.DossierPath} | NodeId: {item.NodeId}", False, 9))
            Next
            body.Append(CreateParagraph("Материалы разрешённой области", True, 12))
            ' This list covers every included document whatever its analysis state, so analyzed
            ' documents appear in both lists.
            For Each item In run.Documents.Where(Function(entry) entry.Included)
                body.Append(CreateParagraph($"• {item.FileName} | {item.DossierPath} | обработка: {item.AnalysisState} | NodeId: {item.NodeId}", False, 9))
            Next
            ' Saved before disposal so the body is persisted to the package.
            mainPart.Document.Save()
        End Using
        Return destinationPath
    End Function

    ''' <summary>
    ''' Builds a paragraph holding a single run. Word measures FontSize in half-points, so 14 points
    ''' is written as "28". A null text becomes an empty run.
    ''' </summary>
    Private Function CreateParagraph(text As String, bold As Boolean, fontSizePoints As Integer) As Paragraph
        Dim properties = New RunProperties()
        If bold Then properties.Append(New Bold())
        properties.Append(New FontSize() With {.Val = (fontSizePoints * 2).ToString(CultureInfo.InvariantCulture)})
        ' Preserve keeps leading and trailing spaces, which Word would otherwise trim.
        Dim textElement = New Wordprocessing.Text(If(text, "")) With {.Space = SpaceProcessingModeValues.Preserve}
        Return New Paragraph(New Run(properties, textElement))
    End Function

    ''' <summary>
    ''' Writes the headers across row 1 and styles only that span. After the loop, column is one
    ''' past the last header: six headers leave it at 7, so the styled range covers columns 1 to 6.
    ''' </summary>
    Private Sub WriteHeaders(worksheet As IXLWorksheet, headers As IEnumerable(Of String))
        Dim column = 1
        For Each header In headers
            worksheet.Cell(1, column).Value = header
            column += 1
        Next
        worksheet.Range(1, 1, 1, column - 1).Style.Font.Bold = True
        worksheet.Range(1, 1, 1, column - 1).Style.Fill.BackgroundColor = XLColor.FromHtml("#DCEAF7")
    End Sub

    ''' <summary>
    ''' Freezing row 1 keeps the headers visible while scrolling. After auto-sizing, every used
    ''' column is capped at width 55, so long text wraps within the cell instead of stretching the
    ''' sheet.
    ''' </summary>
    Private Sub FormatWorksheet(worksheet As IXLWorksheet)
        worksheet.SheetView.FreezeRows(1)
        worksheet.Columns().AdjustToContents(1, 80)
        For Each column In worksheet.ColumnsUsed()
            If column.Width > 55 Then column.Width = 55
        Next
        worksheet.CellsUsed().Style.Alignment.WrapText = True
        worksheet.CellsUsed().Style.Alignment.Vertical = XLAlignmentVerticalValues.Top
        ' The filter covers the used range, so the header row written by WriteHeaders becomes the
        ' filter row.
        worksheet.RangeUsed().SetAutoFilter()
    End Sub

    ''' <summary>
    ''' A null sequence is treated as empty. Each evidence item becomes its own div containing an
    ''' encoded quote and verification message. The parts are joined with no separator, and a fixed
    ''' placeholder is returned when no evidence exists.
    ''' </summary>
    Private Function BuildEvidenceHtml(evidenceItems As IEnumerable(Of DossierReviewEvidence)) As String
        Dim parts = New List(Of String)()
        For Each item In If(evidenceItems, Enumerable.Empty(Of DossierReviewEvidence)())
            Dim verification = If(item.IsVerified, "подтверждено", "не подтверждено")
            parts.Add($"<div><strong>{H(item.FileName)}</strong> — {H(item.LocationLabel)} — {H(verification)}<div class='quote'>{H(item.Quote)}</div><small>{H(item.VerificationMessage)}</small></div>")
        Next
        Return If(parts.Count > 0, String.Join("", parts), "Нет подтверждённого фрагмента")
    End Function

    ''' <summary>
    ''' Plain-text counterpart for spreadsheet cells: one pipe-separated line per item, without the
    ''' verification message. Unlike the HTML variant, no evidence yields an empty string rather
    ''' than a placeholder.
    ''' </summary>
    Private Function BuildEvidenceText(evidenceItems As IEnumerable(Of DossierReviewEvidence)) As String
        Return String.Join(Environment.NewLine, If(evidenceItems, Enumerable.Empty(Of DossierReviewEvidence)()).Select(Function(item) $"{item.FileName} | {item.LocationLabel} | {If(item.IsVerified, "подтверждено", "не подтверждено")} | {item.Quote}"))
    End Function

    ''' <summary>
    ''' Null becomes an empty string before encoding. WebUtility.HtmlEncode also escapes quote
    ''' characters, which the single-quoted class attribute relies on.
    ''' </summary>
    Private Function H(value As String) As String
        Return WebUtility.HtmlEncode(If(value, ""))
    End Function

    Private Sub ValidateExportArguments(run As DossierReviewRun, destinationPath As String)
        If run Is Nothing Then Throw New ArgumentNullException(NameOf(run))
        If String.IsNullOrWhiteSpace(destinationPath) Then Throw New ArgumentException("Destination path is required.", NameOf(destinationPath))
    End Sub

    ''' <summary>
    ''' GetFullPath resolves a relative path against the current directory before the parent is
    ''' taken. The parent can be null for a root path, in which case nothing is created.
    ''' CreateDirectory does nothing when the folder already exists.
    ''' </summary>
    Private Sub EnsureParentDirectory(destinationPath As String)
        Dim directoryPath = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(destinationPath))
        If Not String.IsNullOrWhiteSpace(directoryPath) Then System.IO.Directory.CreateDirectory(directoryPath)
    End Sub

    ''' <summary>
    ''' Returns the first value that is not null or whitespace, otherwise "". For example,
    ''' FirstNonEmpty("  ", "x") returns "x", and a null array is treated as empty.
    ''' </summary>
    Private Function FirstNonEmpty(ParamArray values As String()) As String
        For Each value In If(values, Array.Empty(Of String)())
            If Not String.IsNullOrWhiteSpace(value) Then Return value
        Next
        Return ""
    End Function
End Class
