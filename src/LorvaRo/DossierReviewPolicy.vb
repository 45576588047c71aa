' Provides the deterministic rules around an AI-assisted dossier review. It maps review and scope
' codes to Russian display labels and fingerprints the included documents and files with SHA-256.
' It scores extracted text, finds page markers in Markdown, and cuts the first balanced JSON
' object out of a model reply. It also maps free-form severity, confidence and status words onto
' fixed vocabularies, builds a run-independent finding key, and locates a quoted passage in a
' parsed JSON export to recover its page and bounding box. The only shared state is the read-only
' set of compiled page-marker patterns.
Imports System.IO
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' Локальные правила: освобождают ИИ слоя от задач, которые детерминированно
''' выполняются кодом. Здесь собраны отображаемые названия, фильтрация области проверки,
''' извлечение JSON из ответа ИИ, нормализация его словарей, консервативные оценки качества
''' и детерминированная локализация ссылок.
'''
''' Отделение правил от UI важно для воспроизводимости проверки: одинаковый ответ ИИ и
''' одинаковые входные файлы всегда приводят к одинаковой нормализованной находке.
''' </summary>
Public NotInheritable Class DossierReviewPolicy
    ''' <summary>
    ''' Recognises three marker shapes, case-insensitively: an HTML comment such as "&lt;!-- page:
    ''' 12 --&gt;", a Markdown heading such as "## Page 12", and a line that is only "[Страница
    ''' 12]". Group 1 captures the page number.
    ''' </summary>
    Private Shared ReadOnly PageMarkerPatterns As Regex() = {
        New Regex("(?i)<!--\s*(?:page|page_no|страница)\s*[:=]?\s*(\d+)\s*-->", RegexOptions.Compiled),
        New Regex("(?i)^\s*#{1,6}\s*(?:page|страница)\s+(\d+)\b", RegexOptions.Compiled),
        New Regex("(?i)^\s*\[(?:page|страница)\s+(\d+)\]\s*$", RegexOptions.Compiled)
    }

    ''' <summary>
    ''' All members are shared, so the private constructor prevents instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Matching is trimmed and case-insensitive. Null, empty or unknown codes, including
    ''' misspellings, all fall through to the regulator-request label.
    ''' </summary>
    Public Shared Function GetReviewTypeDisplayName(reviewType As String) As String
        Select Case (If(reviewType, "")).Trim().ToLowerInvariant()
            Case "pre-export"
                Return "Финальная проверка перед экспортом"
            Case "consistency"
                Return "Проверка непротиворечивости"
            Case "lifecycle-placement"
                Return "Жизненный цикл и размещение"
            Case "terminology"
                Return "Терминология и переводы"
            Case Else
                Return "Ответ на запрос регулятора"
        End Select
    End Function

    ''' <summary>
    ''' Any code not listed here, including null, is shown as the selected-documents scope.
    ''' </summary>
    Public Shared Function GetScopeDisplayName(scopeKind As String) As String
        Select Case (If(scopeKind, "")).Trim().ToLowerInvariant()
            Case "current-sequence"
                Return "Текущая последовательность"
            Case "current-documents"
                Return "Все актуальные документы"
            Case "full-lifecycle"
                Return "Весь жизненный цикл"
            Case Else
                Return "Выбранные документы и разделы"
        End Select
    End Function

    ''' <summary>
    ''' Null and excluded documents are skipped. Node id and file hash are lower-cased and the
    ''' status is upper-cased, but sequence numbers are only trimmed, so their case still changes
    ''' the hash.
    ''' </summary>
    Public Shared Function ComputeScopeSnapshotHash(documents As IEnumerable(Of DossierReviewDocument)) As String
        Dim lines As New List(Of String)()
        For Each document In If(documents, Enumerable.Empty(Of DossierReviewDocument)())
            If document Is Nothing OrElse Not document.Included Then Continue For
            lines.Add(String.Join("|", {
                      (If(document.NodeId, "")).Trim().ToLowerInvariant(),
                      (If(document.FileHash, "")).Trim().ToLowerInvariant(),
                      (If(document.SequenceIn, "")).Trim(),
                      (If(document.SequenceOut, "")).Trim(),
                      (If(document.StatusSystemCode, "")).Trim().ToUpperInvariant()}))
        Next

        ' Ordinal sorting makes the hash independent of the order in which documents arrive, so
        ' the same set always gives the same fingerprint.
        lines.Sort(StringComparer.Ordinal)
        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Dim bytes = System.Text.Encoding.UTF8.GetBytes(String.Join(vbLf, lines))
            ' The result is 64 lower-case hex characters, which keeps string comparison with
            ' ComputeFileSha256 output consistent.
            Return Convert.ToHexString(sha.ComputeHash(bytes)).ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Returns an empty string for a blank path or a missing file instead of throwing. Errors
    ''' raised while opening an existing file still propagate.
    ''' </summary>
    Public Shared Function ComputeFileSha256(filePath As String) As String
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then Return ""
        Using stream = File.OpenRead(filePath)
            Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                Return Convert.ToHexString(sha.ComputeHash(stream)).ToLowerInvariant()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Example: 200 characters, 180 of them readable, 4 of them U+FFFD. That gives 100×0.9 −
    ''' 240×0.02 = 85.2, which CInt turns into 85, labelled "Хорошее" as long as the length and
    ''' letter-ratio caps below do not apply.
    ''' </summary>
    Public Shared Function EvaluateTextQuality(content As String, ByRef qualityLabel As String) As Integer
        Dim text = If(content, "")
        If String.IsNullOrWhiteSpace(text) Then
            qualityLabel = "Текст отсутствует"
            Return 0
        End If

        Dim sampleLength = text.Length
        Dim readable = 0
        Dim replacement = 0
        Dim unsafeControl = 0
        Dim letters = 0
        For Each ch In text
            ' U+FFFD is a Unicode symbol, so it also counts as readable in the second check. Its
            ' cost comes only from the corruption ratio.
            If ch = ChrW(&HFFFD) Then
                replacement += 1
            ElseIf Char.IsControl(ch) AndAlso ch <> ControlChars.Cr AndAlso ch <> ControlChars.Lf AndAlso ch <> ControlChars.Tab Then
                unsafeControl += 1
            End If

            If Char.IsLetterOrDigit(ch) Then
                readable += 1
                If Char.IsLetter(ch) Then letters += 1
            ElseIf Char.IsWhiteSpace(ch) OrElse Char.IsPunctuation(ch) OrElse Char.IsSymbol(ch) Then
                readable += 1
            End If
        Next

        Dim readableRatio = readable / Math.Max(1.0, CDbl(sampleLength))
        Dim letterRatio = letters / Math.Max(1.0, CDbl(sampleLength))
        Dim corruptionRatio = (replacement + unsafeControl) / Math.Max(1.0, CDbl(sampleLength))
        ' Every 1% of corrupted characters costs 2.4 points, so the score can go negative here
        ' until the clamp below.
        Dim score = CInt(100.0 * readableRatio - 240.0 * corruptionRatio)

        ' Очень короткий текст нельзя считать пригодным к юридической проверке, даже если
        ' в нем нет замещающих символов. Порог намеренно консервативен: лучше пометить
        ' коротко извлечённый раздел как требующий внимания, чем тихо пропустить пустой экспорт.
        If text.Trim().Length < 120 Then
            ' A cap of 35 always yields "Низкое", whatever the ratios are.
            score = Math.Min(score, 35)
        ElseIf letterRatio < 0.2 Then
            ' Applied only to text of at least 120 characters. Content that is mostly digits or
            ' symbols, such as tables, can reach at most "Требует внимания".
            score = Math.Min(score, 55)
        End If

        ' Clamped to 0–100. Label thresholds are 80 and 55.
        score = Math.Max(0, Math.Min(100, score))
        If score >= 80 Then
            qualityLabel = "Хорошее"
        ElseIf score >= 55 Then
            qualityLabel = "Требует внимания"
        Else
            qualityLabel = "Низкое"
        End If
        Return score
    End Function

    Public Shared Function EstimatePageFromMarkdown(markdownPath As String, lineNumber As Integer) As Integer
        If String.IsNullOrWhiteSpace(markdownPath) OrElse Not File.Exists(markdownPath) OrElse lineNumber <= 0 Then Return 0
        Dim currentLine = 0
        Dim currentPage = 0
        For Each line In File.ReadLines(markdownPath)
            currentLine += 1
            For Each pattern In PageMarkerPatterns
                Dim match = pattern.Match(If(line, ""))
                If match.Success Then
                    ' If parsing fails, for example on too many digits, TryParse sets the page to
                    ' 0.
                    Integer.TryParse(match.Groups(1).Value, currentPage)
                    ' Leaves only the pattern loop: the first matching pattern wins for that line.
                    Exit For
                End If
            Next
            ' Stopping here means the rest of the file is never read, because ReadLines is lazy.
            If currentLine >= lineNumber Then Exit For
        Next
        Return currentPage
    End Function

    Public Shared Function ExtractJsonObject(rawText As String) As String
        Dim text = If(rawText, "").Trim()
        If String.IsNullOrWhiteSpace(text) Then Return ""

        ' When the reply wraps JSON in a fenced block, only the block's content is scanned.
        Dim fenced = Regex.Match(text, "(?is)```(?:json)?\s*(\{.*\})\s*```")
        If fenced.Success Then text = fenced.Groups(1).Value.Trim()

        Dim startIndex = text.IndexOf("{"c)
        If startIndex < 0 Then Return ""

        ' Depth counting ignores braces inside string literals, so a reply such as {"a":"}"} tail
        ' yields {"a":"}"}. The result is not validated as JSON.
        Dim depth = 0
        Dim inString = False
        Dim escaped = False
        For i = startIndex To text.Length - 1
            Dim ch = text(i)
            ' Inside a string only the backslash escape and the closing quote matter, so an
            ' escaped quote does not end the string.
            If inString Then
                If escaped Then
                    escaped = False
                ElseIf ch = "\"c Then
                    escaped = True
                ElseIf ch = """"c Then
                    inString = False
                End If
                Continue For
            End If

            If ch = """"c Then
                inString = True
            ElseIf ch = "{"c Then
                depth += 1
            ElseIf ch = "}"c Then
                depth -= 1
                ' Returns as soon as the first object closes. Any text after it is dropped.
                If depth = 0 Then Return text.Substring(startIndex, i - startIndex + 1)
            End If
        Next

        ' An object that never closes yields an empty string, just as a reply without "{" does.
        Return ""
    End Function

    Public Shared Function NormalizeSeverity(rawValue As String) As String
        Select Case (If(rawValue, "")).Trim().ToLowerInvariant()
            ' "high" here means severity, so it maps to critical. "medium" and "warning" map to
            ' major, and anything unrecognised or empty becomes information.
            Case "critical", "критическое", "критический", "high" : Return "critical"
            Case "major", "warning", "существенное", "существенный" : Return "major"
            Case "medium" : Return "major"
            Case Else : Return "information"
        End Select
    End Function

    Public Shared Function NormalizeConfidence(rawValue As String) As String
        ' Unknown or empty confidence defaults to medium rather than to either extreme.
        Select Case (If(rawValue, "")).Trim().ToLowerInvariant()
            Case "high", "высокая", "высокий" : Return "high"
            Case "low", "низкая", "низкий" : Return "low"
            Case Else : Return "medium"
        End Select
    End Function

    Public Shared Function NormalizeRequirementStatus(rawValue As String) As String
        ' Any status word not listed becomes impossible-to-check.
        Select Case (If(rawValue, "")).Trim().ToLowerInvariant()
            Case "completed", "done", "выполнено" : Return "completed"
            Case "partial", "partially-completed", "частично выполнено", "частично" : Return "partial"
            Case "not-completed", "not_completed", "не выполнено", "missing" : Return "not-completed"
            Case Else : Return "impossible-to-check"
        End Select
    End Function

    ' Ключ устойчивости нужен для пометок, переживающих повторный запуск. Он намеренно
    ' не зависит от названия модели и локального идентификатора находки, но учитывает
    ' состав доказательств, чтобы гибридизированная находка оставалась самостоятельной.
    Public Shared Function BuildFindingKey(finding As DossierReviewFinding) As String
        ' The key lower-cases the check id and the object name, collapses whitespace in the
        ' description, and adds the distinct, sorted evidence node ids. Evidence with node ids
        ' "B", "a" and "b" therefore contributes "a,b", so reordering or duplicating evidence does
        ' not change the key.
        If finding Is Nothing Then Return ""
        Dim evidenceKeys = String.Join(",", finding.Evidence.
            Where(Function(item) item IsNot Nothing).
            Select(Function(item) (If(item.NodeId, "")).Trim().ToLowerInvariant()).
            Distinct().OrderBy(Function(value) value))
        Return String.Join("|", {
            (If(finding.CheckId, "")).Trim().ToLowerInvariant(),
            (If(finding.ObjectName, "")).Trim().ToLowerInvariant(),
            CollapseWhitespace(finding.Description).ToLowerInvariant(),
            evidenceKeys})
    End Function

    Public Shared Function CollapseWhitespace(value As String) As String
        ' Any run of whitespace, including line breaks, becomes one space. Null becomes empty.
        Return Regex.Replace(If(value, ""), "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' The outputs are reset first, so a False result always leaves page 0 and an empty bounding
    ''' box. A True result can still report page 0 when the matched element has no page property.
    ''' Any read or parse error returns False.
    ''' </summary>
    Public Shared Function TryFindPageInDoclingJson(jsonPath As String, quote As String, ByRef pageNumber As Integer, ByRef boundingBoxJson As String) As Boolean
        pageNumber = 0
        boundingBoxJson = ""
        If String.IsNullOrWhiteSpace(jsonPath) OrElse Not File.Exists(jsonPath) OrElse String.IsNullOrWhiteSpace(quote) Then Return False
        Try
            Using document = JsonDocument.Parse(File.ReadAllText(jsonPath, System.Text.Encoding.UTF8))
                Dim normalizedQuote = CollapseWhitespace(quote).ToLowerInvariant()
                ' Long quotes are cut to 120 characters, so a quote still matches when only its
                ' beginning appears in one element.
                If normalizedQuote.Length > 120 Then normalizedQuote = normalizedQuote.Substring(0, 120)
                Return TryFindTextElement(document.RootElement, normalizedQuote, pageNumber, boundingBoxJson)
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Depth-first search in document order, stopping at the first object whose non-empty "text"
    ''' contains the quote. An object also matches when the quote begins with the first 120
    ''' characters of its text, for a quote that runs past one element. Example: the quote "dose 10
    ''' mg daily" matches an element whose text is "Dose 10 mg". Page and box are then looked up
    ''' only inside the matched object.
    ''' </summary>
    Private Shared Function TryFindTextElement(element As JsonElement, normalizedQuote As String, ByRef pageNumber As Integer, ByRef boundingBoxJson As String) As Boolean
        If element.ValueKind = JsonValueKind.Object Then
            Dim textElement As JsonElement
            If element.TryGetProperty("text", textElement) AndAlso textElement.ValueKind = JsonValueKind.String Then
                Dim text = CollapseWhitespace(textElement.GetString()).ToLowerInvariant()
                If Not String.IsNullOrWhiteSpace(text) AndAlso
                   (text.Contains(normalizedQuote) OrElse normalizedQuote.StartsWith(If(text.Length > 120, text.Substring(0, 120), text), StringComparison.Ordinal)) Then
                    pageNumber = FindIntegerPropertyRecursive(element, {"page_no", "pageNo", "page", "page_number"})
                    boundingBoxJson = FindJsonPropertyRecursive(element, {"bbox", "bounding_box", "boundingBox"})
                    Return True
                End If
            End If
            For Each child In element.EnumerateObject()
                If TryFindTextElement(child.Value, normalizedQuote, pageNumber, boundingBoxJson) Then Return True
            Next
        ElseIf element.ValueKind = JsonValueKind.Array Then
            For Each child In element.EnumerateArray()
                If TryFindTextElement(child, normalizedQuote, pageNumber, boundingBoxJson) Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Property names are tried in the given order on the current object, and a value found there
    ''' is returned even if it is zero or negative. Results from children are accepted only when
    ''' positive. Both numbers and numeric strings are read.
    ''' </summary>
    Private Shared Function FindIntegerPropertyRecursive(element As JsonElement, names As IEnumerable(Of String)) As Integer
        If element.ValueKind = JsonValueKind.Object Then
            For Each name In names
                Dim [property] As JsonElement
                If element.TryGetProperty(name, [property]) Then
                    Dim value As Integer
                    If [property].ValueKind = JsonValueKind.Number AndAlso [property].TryGetInt32(value) Then Return value
                    If [property].ValueKind = JsonValueKind.String AndAlso Integer.TryParse([property].GetString(), value) Then Return value
                End If
            Next
            For Each child In element.EnumerateObject()
                Dim found = FindIntegerPropertyRecursive(child.Value, names)
                If found > 0 Then Return found
            Next
        ElseIf element.ValueKind = JsonValueKind.Array Then
            For Each child In element.EnumerateArray()
                Dim found = FindIntegerPropertyRecursive(child, names)
                If found > 0 Then Return found
            Next
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns the raw JSON of the first matching property, for example an array of coordinates. A
    ''' child result that is blank counts as not found.
    ''' </summary>
    Private Shared Function FindJsonPropertyRecursive(element As JsonElement, names As IEnumerable(Of String)) As String
        If element.ValueKind = JsonValueKind.Object Then
            For Each name In names
                Dim [property] As JsonElement
                If element.TryGetProperty(name, [property]) Then Return [property].GetRawText()
            Next
            For Each child In element.EnumerateObject()
                Dim found = FindJsonPropertyRecursive(child.Value, names)
                If Not String.IsNullOrWhiteSpace(found) Then Return found
            Next
        ElseIf element.ValueKind = JsonValueKind.Array Then
            For Each child In element.EnumerateArray()
                Dim found = FindJsonPropertyRecursive(child, names)
                If Not String.IsNullOrWhiteSpace(found) Then Return found
            Next
        End If
        Return ""
    End Function
End Class
