''' <summary>
''' Запуск чек-листа <b>или произвольного вопроса к набору материалов</b>: read-only run.
''' Хранится сбоку от ИПБЮЛ, в его ZIP не попадает.
''' <para>
''' Суть сущности — пара «набор материалов [Scope] + инструкция пользователя
''' [UserInstruction]». При пустом <see cref="UserInstruction"/> это
''' чек-лист по актуальному ВНД (поведение до появления свободного
''' сценария); заполненный <see cref="UserInstruction"/> — свободный
''' запрос либо «обогащение» (дополнение) чек-листа вопросом. Прогон
''' никогда не меняет исходные документы ИПБЮЛ: он для себя проверяет
''' набор, ничего не подгоняя под ВНД.
''' </para>
''' </summary>
Public Class DossierReviewRun
    ''' <summary>
    ''' A new run is written with schema version 1.
    ''' </summary>
    Public Property SchemaVersion As Integer = 1
    Public Property RunId As String = ""
    Public Property ProjectName As String = ""
    ''' <summary>Стабильный id типа проверки: <c>"regulator-response"</c>; <c>"free-question"</c> / <c>"enrichment"</c>.</summary>
    Public Property ReviewType As String = "regulator-response"
    ''' <summary>Название типа проверки для отображения.</summary>
    Public Property ReviewTypeDisplayName As String = "Ответ на запрос регулятора"
    ''' <summary>Версия активного чек-листа на момент запуска — для сопоставления потом, когда он обновится.</summary>
    Public Property ChecklistVersion As String = "EACDossier-review-1.0"
    ''' <summary><c>draft</c> → <c>completed</c> / <c>failed</c> / <c>archived</c>.</summary>
    Public Property Status As String = "draft"
    ''' <summary>Запрошенная модель (обычно <c>auto</c>).</summary>
    Public Property Model As String = ""
    ''' <summary>Сконфигурированный провайдер ИИ, через которого шёл запрос.</summary>
    Public Property Provider As String = ""
    ''' <summary>Фактически использованная модель.</summary>
    Public Property ResolvedModel As String = ""
    ''' <summary>Адрес/конечная точка провайдера ИИ (для прозрачности аудита, без секретов).</summary>
    Public Property ProviderEndpoint As String = ""
    ''' <summary>
    ''' Инструкция пользователя для ИИ.
    ''' Пусто — это запуск чек-листа по актуальному ВНД; заполнено — запуск
    ''' произвольного вопроса или «обогащения» чек-листа.
    ''' </summary>
    Public Property UserInstruction As String = ""
    ''' <summary>
    ''' Timestamps are kept as text; the summary's ToString parses UpdatedUtc for display.
    ''' </summary>
    Public Property StartedUtc As String = ""
    Public Property CompletedUtc As String = ""
    Public Property UpdatedUtc As String = ""
    ''' <summary>Хеш снимка входного набора (Scope) — для отладки «что именно ушло в ИИ».</summary>
    Public Property ScopeSnapshotHash As String = ""
    ''' <summary>1-2 предложения ядром ответа для боковой панели.</summary>
    Public Property Summary As String = ""
    ''' <summary>Короткий обзор готовности сабмита по срезу замечаний.</summary>
    Public Property ReadinessSummary As String = ""
    ''' <summary>Черновик письменного ответа — только для UI, не в ZIP ДЕЛА.</summary>
    Public Property DraftText As String = ""
    ''' <summary>Что подавали на вход: материалы, пакеты, режим проверки.</summary>
    Public Property Scope As DossierReviewScope = New DossierReviewScope()
    ''' <summary>
    ''' Every collection starts empty rather than Nothing, so a new run can be filled without null
    ''' checks.
    ''' </summary>
    Public Property Documents As List(Of DossierReviewDocument) = New List(Of DossierReviewDocument)
    Public Property Requirements As List(Of DossierReviewRequirement) = New List(Of DossierReviewRequirement)
    Public Property Findings As List(Of DossierReviewFinding) = New List(Of DossierReviewFinding)
    Public Property AuditTrail As List(Of DossierReviewAuditEntry) = New List(Of DossierReviewAuditEntry)
    Public Property Warnings As List(Of String) = New List(Of String)
    Public Property Errors As List(Of String) = New List(Of String)
    Public Property Usage As DossierReviewUsage = New DossierReviewUsage()
End Class

''' <summary>
''' This is a short listing entry for one run. It holds only the fields needed to show and pick a
''' run, not the run's findings or documents.
''' </summary>
Public Class DossierReviewRunSummary
    Public Property RunId As String = ""
    Public Property ReviewTypeDisplayName As String = ""
    Public Property Status As String = ""
    Public Property UpdatedUtc As String = ""
    Public Property Summary As String = ""
    ''' <summary>
    ''' These counts are stored values and are not recomputed here. Whoever builds the summary must
    ''' set them from the run.
    ''' </summary>
    Public Property DocumentCount As Integer
    Public Property FindingCount As Integer

    Public Overrides Function ToString() As String
        Dim showDate As String = UpdatedUtc
        Dim dt As DateTime
        ' TryParse uses the current culture. If parsing fails, the raw UpdatedUtc text is shown
        ' unchanged. If it succeeds, a value without an offset has Unspecified kind, and
        ' ToLocalTime treats it as UTC.
        If DateTime.TryParse(UpdatedUtc, dt) Then
            showDate = dt.ToLocalTime().ToString("dd.MM.yyyy HH:mm")
        End If
        ' The list line reads as date · type · count · status. The count comes from FindingCount,
        ' not from any findings list.
        Return showDate & " · " & ReviewTypeDisplayName & " · " & FindingCount.ToString() & " замеч. · " & Status
    End Function
End Class

''' <summary>
''' Внутренняя оболочка ответа ИИ — то, что ИИ возвращает по просьбе пользователя.
''' Отделена от <see cref="DossierReviewRun"/>, чтобы ИИ не мог повлиять на
''' идентификатор запуска, статус и тайминг.
''' </summary>
Friend Class DossierReviewAiEnvelope
    Public Property Summary As String = ""
    Public Property Readiness As String = ""
    Public Property Requirements As List(Of DossierReviewAiRequirement) = New List(Of DossierReviewAiRequirement)
    Public Property Findings As List(Of DossierReviewAiFinding) = New List(Of DossierReviewAiFinding)
    Public Property Draft As String = ""
End Class

''' <summary>
''' Severity, Confidence and TechnicalState are free strings. This type does not restrict their
''' values.
''' </summary>
Friend Class DossierReviewAiFinding
    Public Property CheckId As String = ""
    Public Property Severity As String = ""
    Public Property ObjectName As String = ""
    Public Property Description As String = ""
    Public Property Recommendation As String = ""
    Public Property TechnicalState As String = ""
    Public Property Confidence As String = ""
    Public Property Evidence As List(Of DossierReviewAiEvidence) = New List(Of DossierReviewAiEvidence)
End Class

Friend Class DossierReviewAiEvidence
    Public Property NodeId As String = ""
    Public Property Quote As String = ""
    ''' <summary>
    ''' Page and Line stay 0 when the answer leaves them out.
    ''' </summary>
    Public Property Page As Integer
    Public Property Line As Integer
End Class
