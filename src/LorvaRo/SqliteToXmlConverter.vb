' Runs a SQL query on an open SQLite connection and writes the rows as one regulatory XML dossier
' file. The constructor takes a schema index and looks up every namespace and the schemaLocation
' once from RegulatoryXmlSchemaCatalog. ConvertSqliteToXml loads the whole result into a
' DataTable, then builds the root element. It fills the header from the first row and adds one
' RegistrationDossierDocDetails element per row. The helper readers return Nothing for an absent
' column or a DBNull value, and AddOptionalElement then drops that element, so a query may leave
' out optional columns.
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.IO
Imports System.Xml.Linq

Public Class SqliteToXmlConverter
    Private ReadOnly docNs As XNamespace
    Private ReadOnly ccdoNs As XNamespace
    Private ReadOnly hccdoNs As XNamespace
    Private ReadOnly hcsdoNs As XNamespace
    Private ReadOnly csdoNs As XNamespace
    Private ReadOnly xsiNs As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"
    Private ReadOnly schemaLocation As String
    ''' <summary>
    ''' Compared against Version100Index: when equal, the API and SOLVENT attribute elements are
    ''' written; when greater, DrugRegistrationDocCode carries a codeListId and the substance,
    ''' product, indication and manufacturer names are added.
    ''' </summary>
    Private ReadOnly schemaindex As Integer

    Public Sub New(Optional requestedSchemaIndex As Integer = RegulatoryXmlSchemaCatalog.Version100Index)
        schemaindex = requestedSchemaIndex
        docNs = RegulatoryXmlSchemaCatalog.GetDocumentNamespace(schemaindex)
        ccdoNs = RegulatoryXmlSchemaCatalog.GetComplexNamespace(schemaindex)
        hccdoNs = RegulatoryXmlSchemaCatalog.GetHealthComplexNamespace(schemaindex)
        hcsdoNs = RegulatoryXmlSchemaCatalog.GetHealthSimpleNamespace(schemaindex)
        csdoNs = RegulatoryXmlSchemaCatalog.GetSimpleNamespace(schemaindex)
        schemaLocation = RegulatoryXmlSchemaCatalog.GetSchemaLocation(schemaindex)
    End Sub


    Public Sub ConvertSqliteToXml(xmlOutputPath As String, connection As SQLiteConnection, Optional sql As String = Nothing)
        Try
            ' A Nothing, empty or whitespace query falls back to the default export query, so
            ' callers usually pass only the connection.
            If String.IsNullOrWhiteSpace(sql) Then
                sql = SQLQueries.qExportXML
            End If

            ' The command is never opened here, so the caller owns the connection and must open it
            ' before the call and close it afterwards.
            If connection Is Nothing OrElse connection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("SQLite connection is not provided or not open.")
            End If

            Dim outputDirectory = Path.GetDirectoryName(xmlOutputPath)
            ' GetDirectoryName returns an empty string for a bare file name such as "out.xml", and
            ' then nothing is created and the file goes to the current directory.
            If Not String.IsNullOrEmpty(outputDirectory) AndAlso Not Directory.Exists(outputDirectory) Then Directory.CreateDirectory(outputDirectory)

            Dim dt As New DataTable()
            Using cmd As New SQLiteCommand(sql, connection)
                Using adapter As New SQLiteDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
            Dim root As XElement = CreateRootElement()

            ' With no rows the file still gets the root with every namespace declaration and
            ' schemaLocation, but no header or document elements.
            If dt.Rows.Count = 0 Then
                DossierDiagnosticLog.Step("SqliteToXmlConverter.ConvertSqliteToXml", "empty-result", "", "A minimal regulatory XML document was created: " & xmlOutputPath)
                Dim emptyDocument As New XDocument(New XDeclaration("1.0", "utf-8", "yes"), root)
                emptyDocument.Save(xmlOutputPath)
                Return
            End If

            ' Header values come only from the first row; the same columns in later rows are
            ' ignored, so the query should repeat them consistently or order the rows on purpose.
            Dim firstRow As DataRow = dt.Rows(0)

            AddOptionalElement(root, csdoNs + "EDocCode", GetDbString(firstRow, "EDocCode"))
            AddOptionalElement(root, csdoNs + "EDocId", GetDbString(firstRow, "EDocId"))
            ' --- EDocDateTime (формат yyyy-MM-ddTHH:mm:ss.f)
            Dim eDocDateTime = GetDbDateTimeString(firstRow, "EDocDateTime")
            AddOptionalElement(root, csdoNs + "EDocDateTime", eDocDateTime)

            Dim unifiedCountry = GetDbString(firstRow, "UnifiedCountryCode")
            Dim codeListId = "P.CLS.019"
            If Not String.IsNullOrEmpty(unifiedCountry) Then
                root.Add(New XElement(csdoNs + "UnifiedCountryCode", New XAttribute("codeListId", codeListId), unifiedCountry))
            End If
            AddOptionalElement(root, hcsdoNs + "RegistrationKindCode", GetDbString(firstRow, "RegistrationKindCode"))

            ' --- Основной цикл по файлам ---
            For Each row As DataRow In dt.Rows
                ' In VB a Nothing string compares equal to "", so a row with no OperationAttribute
                ' counts as not "delete" and keeps its DocName, path, checksum, algorithm and
                ' ModDocId.
                Dim operationAttr = GetDbString(row, "OperationAttribute")
                Dim fileElement As New XElement(hccdoNs + "RegistrationDossierDocDetails")

                AddOptionalElement(fileElement, hcsdoNs + "RegistrationFileIndicator", GetDbString(row, "RegistrationFileIndicator"))
                AddOptionalElement(fileElement, csdoNs + "DocId", GetDbString(row, "DocId"))

                ' --- DocName только если operationAttribute <> "delete"
                If operationAttr <> "delete" Then
                    AddOptionalElement(fileElement, csdoNs + "DocName", GetDbString(row, "DocName"))
                End If

                ' For newer schemas this element is always added, even when the column is Nothing,
                ' and it then comes out empty with only its codeListId; the older branch omits it.
                If schemaindex > RegulatoryXmlSchemaCatalog.Version100Index Then
                    fileElement.Add(New XElement(hcsdoNs + "DrugRegistrationDocCode", New XAttribute("codeListId", "2058"),
                    GetDbString(row, "DrugRegistrationDocCode")))
                Else
                    AddOptionalElement(fileElement, hcsdoNs + "DrugRegistrationDocCode", GetDbString(row, "DrugRegistrationDocCode"))
                End If
                ' --- DocCreationDate (формат yyyy-MM-dd)
                Dim docCreationDate = GetDbDateString(row, "DocCreationDate")
                AddOptionalElement(fileElement, csdoNs + "DocCreationDate", docCreationDate)

                ' --- атрибуты файла ---
                Dim apiCode = GetDbString(row, "attrAPI")
                ' The API and SOLVENT entries are written only for exactly Version100Index and are
                ' dropped for every later schema.
                If Not String.IsNullOrEmpty(apiCode) And schemaindex = RegulatoryXmlSchemaCatalog.Version100Index Then
                    fileElement.Add(New XElement(hcsdoNs + "DrugAttributeEnumText",
                        New XAttribute("AttributeKindName", "API"),
                        apiCode))
                End If
                Dim solvCode = GetDbString(row, "attrSOLVENT")
                If Not String.IsNullOrEmpty(solvCode) And schemaindex = RegulatoryXmlSchemaCatalog.Version100Index Then
                    fileElement.Add(New XElement(hcsdoNs + "DrugAttributeEnumText",
                        New XAttribute("AttributeKindName", "SOLVENT"),
                        solvCode))
                End If
                ' The kind code "05" marks the file-path entry; XmlToZipArchiver selects exactly
                ' these elements to remap their values and pack the files.
                Dim attrPath = GetDbString(row, "DrugAttributeEnumText")
                If Not String.IsNullOrEmpty(attrPath) And operationAttr <> "delete" Then
                    fileElement.Add(New XElement(hcsdoNs + "DrugAttributeEnumText",
                        New XAttribute("DrugAttributeKindEnumCode", "05"),
                        attrPath))
                End If
                Dim CheckSum As String = GetDbString(row, "CheckSum")
                If Not String.IsNullOrEmpty(CheckSum) And operationAttr <> "delete" Then
                    fileElement.Add(New XElement(hcsdoNs + "DrugAttributeEnumText",
                        New XAttribute("AttributeKindName", "CHECKSUMM"), CheckSum))
                End If
                Dim CheckAlgorithm As String = GetDbString(row, "CheckAlgorithm")
                If Not String.IsNullOrEmpty(CheckAlgorithm) And operationAttr <> "delete" Then
                    fileElement.Add(New XElement(hcsdoNs + "DrugAttributeEnumText",
                        New XAttribute("AttributeKindName", "CHECK_ALG"), CheckAlgorithm))
                End If
                Dim ModDocId As String = GetDbString(row, "ModDocId")
                If Not String.IsNullOrEmpty(ModDocId) And operationAttr <> "delete" Then
                    fileElement.Add(
                        New XElement(hcsdoNs + "DrugAttributeEnumText",
                        New XAttribute("AttributeKindName", "ModDocId"),
                        ModDocId)
                        )
                End If

                ' --- остальные элементы файла ---
                AddOptionalElement(fileElement, hcsdoNs + "SubmissionSequence", GetDbString(row, "SubmissionSequence"))
                AddOptionalElement(fileElement, hcsdoNs + "OperationAtribute", GetDbString(row, "OperationAttribute"))
                ' These five name elements exist only for schemas after Version100Index and are
                ' each skipped when their column is empty.
                If schemaindex > RegulatoryXmlSchemaCatalog.Version100Index Then
                    AddOptionalElement(fileElement, hcsdoNs + "ActiveSubstanceName", GetDbString(row, "ActiveSubstanceName"))
                    AddOptionalElement(fileElement, hcsdoNs + "AuxiliarySubstanceName", GetDbString(row, "AuxiliarySubstanceName"))
                    AddOptionalElement(fileElement, hcsdoNs + "DrugProductName", GetDbString(row, "DrugProductName"))
                    AddOptionalElement(fileElement, hcsdoNs + "IndicationText", GetDbString(row, "IndicationText"))
                    AddOptionalElement(fileElement, hcsdoNs + "ManufacturerName", GetDbString(row, "ManufacturerName"))
                End If

                root.Add(fileElement)
            Next

            Dim doc As New XDocument(New XDeclaration("1.0", "utf-8", "yes"), root)
            doc.Save(xmlOutputPath)

        Catch ex As Exception
            ' Every failure, including the connection check above, is rethrown as one general
            ' Exception that names the target path and keeps the original as InnerException.
            Throw New Exception($"Ошибка при конвертации SQLite в XML ( -> '{xmlOutputPath}'): {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Declares the doc, ccdo, hccdo, hcsdo, csdo and xsi prefixes on the root so that every child
    ''' serializes with these prefixes instead of generated ones.
    ''' </summary>
    Private Function CreateRootElement() As XElement
        Return New XElement(docNs + "DrugRegistrationDocDossierContentDetails",
                            New XAttribute(XNamespace.Xmlns + "doc", docNs.NamespaceName),
                            New XAttribute(XNamespace.Xmlns + "ccdo", ccdoNs.NamespaceName),
                            New XAttribute(XNamespace.Xmlns + "hccdo", hccdoNs.NamespaceName),
                            New XAttribute(XNamespace.Xmlns + "hcsdo", hcsdoNs.NamespaceName),
                            New XAttribute(XNamespace.Xmlns + "csdo", csdoNs.NamespaceName),
                            New XAttribute(XNamespace.Xmlns + "xsi", xsiNs.NamespaceName),
                            New XAttribute(xsiNs + "schemaLocation", schemaLocation))
    End Function

    ' --- Вспомогательные функции ---
    Private Function GetDbString(row As DataRow, columnName As String) As String
        ' Checking Columns.Contains before IsNull avoids the ArgumentException that IsNull throws
        ' for an unknown column name.
        If row Is Nothing OrElse Not row.Table.Columns.Contains(columnName) OrElse row.IsNull(columnName) Then Return Nothing
        Return row(columnName).ToString()
    End Function


    ''' <summary>
    ''' A DateTime is formatted directly, and a string is parsed with the current culture and
    ''' reformatted. Any other type, or a string that does not parse, is returned as its ToString
    ''' text, so the output may not match yyyy-MM-dd.
    ''' </summary>
    Private Function GetDbDateString(row As DataRow, columnName As String) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains(columnName) OrElse row.IsNull(columnName) Then Return Nothing
        Dim val = row(columnName)
        If TypeOf val Is DateTime Then
            Return CType(val, DateTime).ToString("yyyy-MM-dd")
        ElseIf TypeOf val Is String Then
            Dim dt As DateTime
            If DateTime.TryParse(val.ToString(), dt) Then
                Return dt.ToString("yyyy-MM-dd")
            End If
            ' если не распарсилось — вернуть как есть
            Return val.ToString()
        End If
        Return val.ToString()
    End Function

    Private Function GetDbDateTimeString(row As DataRow, columnName As String) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains(columnName) OrElse row.IsNull(columnName) Then Return Nothing
        Dim val = row(columnName)
        If TypeOf val Is DateTime Then
            ' The custom "f" specifier keeps only tenths of a second, truncated: 14:20:05.375
            ' becomes "T14:20:05.3".
            Return CType(val, DateTime).ToString("yyyy-MM-ddTHH:mm:ss.f")
        ElseIf TypeOf val Is String Then
            Dim dt As DateTime
            If DateTime.TryParse(val.ToString(), dt) Then
                Return dt.ToString("yyyy-MM-ddTHH:mm:ss.f")
            End If
            ' если не распарсилось — вернуть как есть
            Return val.ToString()
        End If
        Return val.ToString()
    End Function

    ''' <summary>
    ''' Only Nothing and "" are skipped; a whitespace-only value still produces an element.
    ''' </summary>
    Private Sub AddOptionalElement(parent As XElement, elementName As XName, value As String)
        If Not String.IsNullOrEmpty(value) Then
            parent.Add(New XElement(elementName, value))
        End If
    End Sub

End Class
