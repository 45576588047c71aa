' Builds a Word document from a DOTX template and a DataTable. The template is copied to the
' output path and retyped as a regular document, then a table with grouped rows is built from the
' data. Placeholder text is replaced in the body, headers, footers, footnotes and endnotes, and
' the table is inserted just before the final section properties. Page settings are applied, and
' then header tables are rescaled to fit the text width of that same section.
' ExportDataTableToWord depends on this order, because each step reads what the one before it left
' in the file.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Globalization
Imports Math = System.Math


Partial Public Class WordTableExporter
    ''' <summary>
    ''' Page size and margin values passed to ApplyPageSettings. Their defaults describe a portrait
    ''' page, since the height exceeds the width.
    ''' </summary>
    Public Class PageSettings
        Public Property PageWidth As Double = 11900
        Public Property PageHeight As Double = 16840
        Public Property MarginTop As Integer = 720
        Public Property MarginBottom As Integer = 720
        Public Property MarginLeft As Integer = 720
        Public Property MarginRight As Integer = 720
        Public Property OverrideMargins As Boolean = True
    End Class

    ''' <summary>
    ''' Overwrites any existing file at the destination, then changes the package's document type so
    ''' the copy opens as a normal document rather than a template. Any exception is written to the
    ''' console and reported as False; ExportDataTableToWord turns that False into an
    ''' InvalidOperationException.
    ''' </summary>
    Public Shared Function ConvertDotxToDocx(sourceDotxPath As String, destinationDocxPath As String) As Boolean
        Try
            ' Фактическое преобразование DOTX в DOCX
            IO.File.Copy(sourceDotxPath, destinationDocxPath, True)
            Using doc = WordprocessingDocument.Open(destinationDocxPath, True)
                doc.ChangeDocumentType(WordprocessingDocumentType.Document)
            End Using
            Return True
        Catch ex As Exception
            Console.WriteLine($"Error converting DOTX to DOCX: {ex.Message}")
            Return False
        End Try
    End Function

    Public Shared Sub ExportDataTableToWord(dt As DataTable,
                                            outputPath As String,
                                            templateDotxPath As String,
                                            groupByFields As List(Of String),
                                            fieldOrder As List(Of String),
                                            pageSettings As PageSettings,
                                            Optional fieldAliases As Dictionary(Of String, String) = Nothing,
                                            Optional templateReplacements As Dictionary(Of String, String) = Nothing)


        ' The conversion has to run first because it creates the output file that the next line
        ' opens for editing.
        If Not ConvertDotxToDocx(templateDotxPath, outputPath) Then Throw New InvalidOperationException("Не удалось преобразовать шаблон содержания DOTX в DOCX.")

        Using wordDocument As WordprocessingDocument = WordprocessingDocument.Open(outputPath, True)
            Dim mainPart As MainDocumentPart = wordDocument.MainDocumentPart
            ' A package with no main part gets a new, empty Document, so the steps below always
            ' have a body to work with.
            If mainPart Is Nothing Then
                mainPart = wordDocument.AddMainDocumentPart()
                mainPart.Document = New Document()
            End If

            If mainPart.Document.Body Is Nothing Then
                mainPart.Document.AppendChild(New Body())
            End If
            Dim body As Body = mainPart.Document.Body

            ' Создаем таблицу
            Dim docTable As Table = If((groupByFields.Count > 0 OrElse fieldOrder.Count > 0), CreateStyledTable(dt, groupByFields, fieldOrder, fieldAliases), Nothing)


            ' Replacement runs before the table is added to the body, so placeholder-like text
            ' inside data cells is left unchanged. The table is Nothing when both groupByFields
            ' and fieldOrder are empty.
            ReplaceTemplateText(wordDocument, templateReplacements)

            ' The last body-level SectionProperties holds the final section's layout and must stay
            ' the last child of the body. The table is therefore inserted before it, or appended
            ' ahead of a newly created one when none exists.
            Dim sectionProperties As SectionProperties = body.Elements(Of SectionProperties)().LastOrDefault()
            If sectionProperties Is Nothing Then
                If docTable IsNot Nothing Then
                    body.Append(docTable)
                End If

                sectionProperties = New SectionProperties()
                body.Append(sectionProperties)
            ElseIf docTable IsNot Nothing Then
                body.InsertBefore(docTable, sectionProperties)
            End If
            ' FitHeaderTablesToPage reads the page width and margins from this same element, so it
            ' must run after ApplyPageSettings to see the final values.
            ApplyPageSettings(sectionProperties, pageSettings)
            FitHeaderTablesToPage(wordDocument, sectionProperties)

            ' Only the main document is saved here; header, footer and note parts are saved by
            ' ReplaceTemplateText and FitHeaderTablesToPage.
            mainPart.Document.Save()
        End Using
    End Sub


    ' Таблицы, вставленные в область печати через PAGE, DOCPROPERTY или другие поля Word,
    ' физически появляются в Word Open XML только в header part. Им нужно ограничить ширину
    ' по содержимому страницы, иначе Word может расширять секцию и переносить следующий раздел
    ' на отдельный лист пропорционально фактической ширине шапки.
    Friend Shared Sub FitHeaderTablesToPage(wordDocument As WordprocessingDocument, sectionProperties As SectionProperties)
        ' Does nothing when there is no main part or no section properties.
        If wordDocument?.MainDocumentPart Is Nothing OrElse sectionProperties Is Nothing Then Exit Sub

        Dim pageSize = sectionProperties.GetFirstChild(Of PageSize)()
        ' Without a page width there is no target to scale to, so no header table is changed.
        If pageSize?.Width Is Nothing Then Exit Sub

        Dim margin = sectionProperties.GetFirstChild(Of PageMargin)()
        ' A missing margin counts as 0.
        Dim leftMargin As Long = If(margin?.Left?.Value, 0)
        Dim rightMargin As Long = If(margin?.Right?.Value, 0)
        ' With the default page settings this is 11900 - 720 - 720 = 10460. The result is clamped
        ' to at least 1.
        Dim availableWidth As Long = Math.Max(1, CLng(pageSize.Width.Value) - leftMargin - rightMargin)

        ' Every header part of the document is processed, not only the headers referenced by this
        ' section.
        For Each headerPart In wordDocument.MainDocumentPart.HeaderParts
            If headerPart.Header Is Nothing Then Continue For

            For Each table As Table In headerPart.Header.Descendants(Of Table)()
                Dim columns = table.Descendants(Of TableGrid)().
                    SelectMany(Function(grid) grid.Elements(Of GridColumn)()).
                    ToList()
                ' Grid columns that have no width add 0 to the total.
                Dim currentWidth = columns.Sum(Function(column) If(column.Width?.Value IsNot Nothing, CLng(column.Width.Value), 0))
                ' A table whose grid has no total width is skipped; this also keeps the division
                ' below from being by zero.
                If currentWidth <= 0 Then Continue For

                Dim properties = table.GetFirstChild(Of TableProperties)()
                If properties Is Nothing Then
                    properties = New TableProperties()
                    table.PrependChild(properties)
                End If

                Dim width = properties.GetFirstChild(Of TableWidth)()
                If width Is Nothing Then
                    width = New TableWidth()
                    properties.PrependChild(width)
                End If
                ' The table's own width is forced to an absolute value equal to the available text
                ' width.
                width.Type = TableWidthUnitValues.Dxa
                width.Width = availableWidth.ToString(CultureInfo.InvariantCulture)

                For Each column In columns
                    Dim sourceWidth As Long = If(column.Width?.Value Is Nothing, 0, CLng(column.Width.Value))
                    ' Each column is scaled by availableWidth / currentWidth. For example, columns
                    ' of 3000 and 9000 (total 12000) with 10460 available become 2615 and 7845. A
                    ' column with no width becomes 1.
                    column.Width = Math.Max(1, CInt(Math.Round(CDbl(sourceWidth * availableWidth) / currentWidth))).ToString(CultureInfo.InvariantCulture)
                Next

                ' Cell widths that are absolute or have no unit are scaled by the same factor as
                ' the grid. Percentage or auto widths, and widths that are not positive integers,
                ' are left as they are.
                For Each cellWidth In table.Descendants(Of TableCellWidth)()
                    If cellWidth.Type Is Nothing OrElse cellWidth.Type.Value = TableWidthUnitValues.Dxa Then
                        Dim sourceWidth As Long
                        If Long.TryParse(cellWidth.Width?.Value, sourceWidth) AndAlso sourceWidth > 0 Then
                            cellWidth.Type = TableWidthUnitValues.Dxa
                            cellWidth.Width = Math.Max(1, CInt(Math.Round(CDbl(sourceWidth * availableWidth) / currentWidth))).ToString(CultureInfo.InvariantCulture)
                        End If
                    End If
                Next
            Next

            ' Each header part is saved even when none of its tables changed.
            headerPart.Header.Save()
        Next
    End Sub

    ''' <summary>
    ''' Returns a table with an optional caption row of field names or aliases. It is followed by
    ''' the data rows, sorted by the group fields, with a merged header row placed wherever a group
    ''' value changes.
    ''' </summary>
    Private Shared Function CreateStyledTable(dt As DataTable, groupByFields As List(Of String), fieldOrder As List(Of String), fieldAliases As Dictionary(Of String, String)) As Table
        Dim docTable As New Table()
        ' A percentage width is measured in fiftieths of a percent, so 5000 makes the table span
        ' the full text width.
        docTable.AppendChild(New TableProperties(
            New TableWidth() With {.Width = "5000", .Type = TableWidthUnitValues.Pct},
            New TableLook() With {.Val = "04A0"}
        ))

        ' Сортируем и фильтруем поля
        Dim selectedFields As List(Of String) = fieldOrder.Where(Function(f) Not groupByFields.Contains(f)).ToList()

        ' Создаем заголовок таблицы
        If selectedFields.Count > 0 Then
            ' The caption row shows the alias for a field when one is given, otherwise the raw
            ' field name.
            Dim headerRow As New TableRow()
            For Each field In selectedFields
                Dim aliasName As String = field
                If fieldAliases IsNot Nothing AndAlso fieldAliases.ContainsKey(field) Then
                    aliasName = fieldAliases(field)
                End If
                Dim cell As New TableCell(New Paragraph(New Run(New Text(aliasName))))
                headerRow.Append(cell)
            Next

            docTable.Append(headerRow)
        End If

        ' Группируем и сортируем данные
        Dim sortedRows As List(Of DataRow) = dt.AsEnumerable().OrderBy(Function(r) String.Join("|", groupByFields.Select(Function(f) r(f).ToString()))).ToList()
        ' Rows were sorted by their group values joined with "|" and compared as strings, so
        ' "A|10" sorts before "A|9". OrderBy keeps the original row order within equal keys. Every
        ' slot here starts as Nothing, and no value from ToString is Nothing, so the first row
        ' always emits a header at each level.
        Dim currentGroups As New List(Of String)(New String(groupByFields.Count - 1) {})

        ' Заполняем таблицу данными
        For Each row As DataRow In sortedRows
            For gIndex As Integer = 0 To groupByFields.Count - 1
                Dim groupField As String = groupByFields(gIndex)
                Dim groupValue As String = row(groupField).ToString()

                ' Alias for groupField
                Dim groupFieldWithAlias As String = groupField
                If fieldAliases IsNot Nothing AndAlso fieldAliases.ContainsKey(groupField) Then
                    groupFieldWithAlias = fieldAliases(groupField)
                End If

                ' When the value at one level changes, deeper levels are reset. Rows (A, x) and
                ' (B, x) therefore produce the headers A, x, B, x: the deeper header repeats under
                ' each new parent.
                If Not String.Equals(currentGroups(gIndex), groupValue, StringComparison.Ordinal) Then
                    ' The header spans all data columns. When there are none it still spans one
                    ' cell.
                    Dim headerRow = CreateGroupHeaderRow(groupValue, gIndex, groupFieldWithAlias, Math.Max(1, selectedFields.Count))
                    docTable.Append(headerRow)
                    currentGroups(gIndex) = groupValue
                    For nextGIndex As Integer = gIndex + 1 To groupByFields.Count - 1
                        currentGroups(nextGIndex) = Nothing
                    Next
                End If
            Next

            ' Заполняем строки таблицы после очередного нового заголовка
            If selectedFields.Count > 0 Then
                Dim newRow As New TableRow()
                For Each columnName As String In selectedFields
                    ' A selected field that is not a column of the DataTable produces an empty
                    ' cell instead of an error.
                    Dim cellText As String = If(row.Table.Columns.Contains(columnName), row(columnName).ToString(), "")
                    Dim contentRun As New Run(New Text(cellText))
                    ' Styling comes from optional style columns of the same row, so every cell in
                    ' the row shares the same font and fill.
                    ApplyTextStyle(contentRun, row)
                    Dim fieldParagraph As New Paragraph(contentRun)
                    Dim cell As New TableCell(fieldParagraph)
                    ApplyCellStyle(cell, row)
                    newRow.Append(cell)
                Next

                docTable.Append(newRow)
            End If
        Next

        Return docTable
    End Function

    ''' <summary>
    ''' The text is shown as "alias: value", or as the value alone when no field name is given.
    ''' </summary>
    Private Shared Function CreateGroupHeaderRow(text As String, level As Integer, fieldName As String, columnCount As Integer) As TableRow
        Dim displayText As String = If(Not String.IsNullOrEmpty(fieldName), $"{fieldName}: {text}", text)
        Dim headerRun As New Run(New Text(displayText))
        Dim runProps As New RunProperties(
            New Bold(),
            New FontSize() With {.Val = CStr(24 - level * 2)}, ' Уменьшаем размер текста для каждого уровня группировки
            New Color() With {.Val = "000000"} ' Черный цвет
        )
        ' FontSize is in half-points, so level 0 is 24 (12 pt), level 1 is 22 (11 pt), and so on.
        ' Top-level rows get the darker fill D9D9D9 and deeper levels get EAEAEA.
        headerRun.PrependChild(runProps)
        Dim headerParagraph As New Paragraph(headerRun)

        Dim cellProps As New TableCellProperties(
            New Shading() With {
                .Val = ShadingPatternValues.Clear,
                .Fill = If(level <> 0, "EAEAEA", "D9D9D9")
            },
            New GridSpan() With {.Val = Math.Max(1, columnCount)}
        )

        ' Объединяем ячейки в строке заголовка
        Dim headerCell As New TableCell(
        cellProps,
        headerParagraph
    )

        ' Добавляем строку заголовка
        Dim headerRow As New TableRow()
        ' The row holds a single cell whose GridSpan covers every column, so it reads as one
        ' merged band.
        headerRow.Append(headerCell)

        Return headerRow
    End Function

    ''' <summary>
    ''' Does nothing when there are no replacements. Parts are handled in this order: main document,
    ''' headers, footers, footnotes and endnotes. Each part except the main document is saved here;
    ''' the caller saves the main document.
    ''' </summary>
    Friend Shared Sub ReplaceTemplateText(wordDocument As WordprocessingDocument, replacements As Dictionary(Of String, String))
        If wordDocument Is Nothing OrElse replacements Is Nothing OrElse replacements.Count = 0 Then Exit Sub

        Dim mainPart = wordDocument.MainDocumentPart
        If mainPart Is Nothing Then Exit Sub

        ReplaceTemplateTextInRoot(mainPart.Document, replacements)

        For Each headerPart In mainPart.HeaderParts
            ReplaceTemplateTextInRoot(headerPart.Header, replacements)
            headerPart.Header?.Save()
        Next

        For Each footerPart In mainPart.FooterParts
            ReplaceTemplateTextInRoot(footerPart.Footer, replacements)
            footerPart.Footer?.Save()
        Next

        If mainPart.FootnotesPart?.Footnotes IsNot Nothing Then
            ReplaceTemplateTextInRoot(mainPart.FootnotesPart.Footnotes, replacements)
            mainPart.FootnotesPart.Footnotes.Save()
        End If

        If mainPart.EndnotesPart?.Endnotes IsNot Nothing Then
            ReplaceTemplateTextInRoot(mainPart.EndnotesPart.Endnotes, replacements)
            mainPart.EndnotesPart.Endnotes.Save()
        End If
    End Sub

    ''' <summary>
    ''' Text elements are gathered once per paragraph. Replacements are applied in the dictionary's
    ''' enumeration order, so text inserted by one key can be matched by a later key. A Nothing
    ''' value is treated as an empty string.
    ''' </summary>
    Private Shared Sub ReplaceTemplateTextInRoot(root As OpenXmlElement, replacements As Dictionary(Of String, String))
        If root Is Nothing Then Exit Sub

        For Each paragraph In root.Descendants(Of Paragraph)()
            Dim texts = paragraph.Descendants(Of Text)().ToList()
            If texts.Count = 0 Then Continue For

            For Each replacement In replacements
                ReplaceTextAcrossRuns(texts, replacement.Key, If(replacement.Value, String.Empty))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Finds findText in the joined text of the paragraph even when it is split across several
    ''' runs. The start and end are mapped to Text elements and offsets, the first element gets the
    ''' prefix plus the replacement, middle elements are cleared, and the last keeps the suffix. For
    ''' example, with "Hel", "lo {NA" and "ME}!", replacing "{NAME}" with "Bob" gives "Hel", "lo
    ''' Bob" and "!". The inserted text takes the formatting of the first run.
    ''' </summary>
    Private Shared Sub ReplaceTextAcrossRuns(texts As List(Of Text), findText As String, replacementText As String)
        If texts Is Nothing OrElse texts.Count = 0 OrElse String.IsNullOrEmpty(findText) Then Exit Sub

        Dim searchFrom As Integer = 0
        Do
            ' The text is joined again on every pass because the previous replacement changed the
            ' lengths of the elements.
            Dim fullText As String = String.Concat(texts.Select(Function(item) If(item.Text, String.Empty)))
            Dim startIndex As Integer = fullText.IndexOf(findText, searchFrom, StringComparison.Ordinal)
            If startIndex < 0 Then Exit Do

            Dim firstTextIndex As Integer = -1
            Dim lastTextIndex As Integer = -1
            Dim firstOffset As Integer = 0
            Dim lastOffset As Integer = 0
            Dim currentStart As Integer = 0
            Dim targetEnd As Integer = startIndex + findText.Length - 1

            For i As Integer = 0 To texts.Count - 1
                Dim value As String = If(texts(i).Text, String.Empty)
                Dim nextStart As Integer = currentStart + value.Length

                ' In the example above, startIndex 6 falls in the second element (which starts at
                ' 3), so firstOffset is 3. targetEnd 11 falls in the third element (which starts
                ' at 9), so lastOffset is 6 + 6 - 9 = 3.
                If firstTextIndex < 0 AndAlso startIndex < nextStart Then
                    firstTextIndex = i
                    firstOffset = startIndex - currentStart
                End If

                If targetEnd < nextStart Then
                    lastTextIndex = i
                    lastOffset = startIndex + findText.Length - currentStart
                    Exit For
                End If

                currentStart = nextStart
            Next

            ' Ends the loop if the match could not be mapped onto the elements.
            If firstTextIndex < 0 OrElse lastTextIndex < 0 Then Exit Do

            Dim firstValue As String = If(texts(firstTextIndex).Text, String.Empty)
            Dim lastValue As String = If(texts(lastTextIndex).Text, String.Empty)
            Dim prefix As String = firstValue.Substring(0, firstOffset)
            Dim suffix As String = lastValue.Substring(lastOffset)

            If firstTextIndex = lastTextIndex Then
                texts(firstTextIndex).Text = prefix & replacementText & suffix
                ' Preserve keeps leading and trailing spaces of the rewritten text from being
                ' collapsed by Word.
                texts(firstTextIndex).Space = SpaceProcessingModeValues.Preserve
            Else
                texts(firstTextIndex).Text = prefix & replacementText
                texts(firstTextIndex).Space = SpaceProcessingModeValues.Preserve

                For i As Integer = firstTextIndex + 1 To lastTextIndex - 1
                    texts(i).Text = String.Empty
                Next

                texts(lastTextIndex).Text = suffix
                texts(lastTextIndex).Space = SpaceProcessingModeValues.Preserve
            End If
            ' Searching resumes after the inserted text, so a replacement that contains the search
            ' text, such as "a" becoming "aa", does not match itself again.
            searchFrom = startIndex + replacementText.Length
        Loop
    End Sub

    ''' <summary>
    ''' Each style column is optional and is applied only when the DataTable has it. FontSize is
    ''' given in points and doubled into half-points, so 11 becomes "22". FontName sets only the
    ''' Ascii font slot.
    ''' </summary>
    Private Shared Sub ApplyTextStyle(run As Run, row As DataRow)
        Dim runProps As New RunProperties()

        ' Настраиваем стили текста, если они определены в строке
        If row.Table.Columns.Contains("FontName") Then
            runProps.Append(New RunFonts() With {.Ascii = row("FontName").ToString()})
        End If

        If row.Table.Columns.Contains("FontSize") Then
            Dim fontSizeValue As Integer = Convert.ToInt32(row("FontSize")) * 2
            Dim fontSizeText As String = fontSizeValue.ToString()
            runProps.Append(New FontSize() With {.Val = fontSizeText})
        End If

        If row.Table.Columns.Contains("FontBold") AndAlso Convert.ToBoolean(row("FontBold")) Then
            runProps.Append(New Bold())
        End If

        If row.Table.Columns.Contains("FontItalic") AndAlso Convert.ToBoolean(row("FontItalic")) Then
            runProps.Append(New Italic())
        End If

        If row.Table.Columns.Contains("FontUnderline") AndAlso Convert.ToBoolean(row("FontUnderline")) Then
            runProps.Append(New Underline() With {.Val = UnderlineValues.Single})
        End If

        If row.Table.Columns.Contains("FontStrike") AndAlso Convert.ToBoolean(row("FontStrike")) Then
            runProps.Append(New Strike())
        End If

        If row.Table.Columns.Contains("FontColor") Then
            ' A leading "#" is removed, so "#FF0000" is stored as "FF0000".
            runProps.Append(New Color() With {.Val = row("FontColor").ToString().TrimStart("#"c)})
        End If

        ' Run properties are prepended because they must be the first child of a run.
        run.PrependChild(runProps)
    End Sub


    ''' <summary>
    ''' The fill is taken from the optional FillColor column, with any leading "#" removed, and is
    ''' applied as a clear shading pattern. The properties are prepended because they must come
    ''' first in a cell.
    ''' </summary>
    Private Shared Sub ApplyCellStyle(cell As TableCell, row As DataRow)
        ' Настраиваем стили ячейки, если они определены в строке
        If row.Table.Columns.Contains("FillColor") Then
            Dim cellProps As New TableCellProperties(
                New Shading() With {
                    .Val = ShadingPatternValues.Clear,
                    .Color = "auto",
                    .Fill = row("FillColor").ToString().TrimStart("#"c)
                }
            )
            cell.PrependChild(cellProps)
        End If
    End Sub
End Class
