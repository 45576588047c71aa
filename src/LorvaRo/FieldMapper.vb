' Translates between the string keys of a node's sub-item columns ("Text" and "0" through "41")
' and named fields, and gives a Russian description for each key. The shared constructor fills the
' forward table and the description table together through AddMapping, then builds the reverse
' table from the forward one, so all three are ready before any public member runs. Lookups by key
' or by name return the input unchanged when nothing matches, but a description lookup for an
' unknown key throws.
#Region "Imports"

Imports System.Collections.ObjectModel

#End Region

Public Class FieldMapper

#Region "Indexes and Fields names mapping to settings file"

    ''' <summary>
    ''' Forward table from sub-item key to field name. Keys use the default ordinal, case-sensitive
    ''' comparer, so "text" does not match "Text".
    ''' </summary>
    Private Shared ReadOnly _fieldMappings As New Dictionary(Of String, String)
    ''' <summary>
    ''' Maps a field name back to its key and is built only in the shared constructor. Every field
    ''' name must be unique, because a repeated name makes Add throw and type initialization fail.
    ''' </summary>
    Private Shared ReadOnly _reverseFieldMappings As New Dictionary(Of String, String)
    ''' <summary>
    ''' Holds the same keys as the forward table, because AddMapping writes both in one call.
    ''' </summary>
    Private Shared ReadOnly _fieldComments As New Dictionary(Of String, String)

    Shared Sub New()
        ' This must run before the loop below, which reads the filled forward table to build its
        ' inverse.
        InitializeMappings()
        ' Заполняем обратный маппинг при инициализации
        For Each kvp In _fieldMappings
            _reverseFieldMappings.Add(kvp.Value, kvp.Key)
        Next
    End Sub

    ''' <summary>
    ''' Each key may be registered only once, because a repeated key throws from Dictionary.Add
    ''' during type initialization.
    ''' </summary>
    Private Shared Sub InitializeMappings()

        AddMapping("Text", "FileName", "название ноды")
        AddMapping("0", "OtdNumber", "номер по ОТД")
        AddMapping("1", "EaesDocCode", "код документа по ЕАЭС")             'int EaesDocCode [one for project]
        AddMapping("2", "EaesFolderName", "Имя папки/файла по ЕАЭС")             'string EaesFolderName [for project and CTD tree nodes]
        AddMapping("3", "FilePath", "Путь к файлу")            'string FilePath [one for attachments nodes]
        AddMapping("4", "MD5LikeHash", "MD5LikeHASH файла кривой без leading zero")             'string MD5LikeHash [for nodes with attachments]
        AddMapping("5", "DossierAddDate", "Дата добавления файла в досье")            'DateTime? DossierAddDate
        AddMapping("6", "Attributes", "Аттрибуты")             'string Attributes [the same for file and its signature]
        AddMapping("7", "MohSubmitDate", "Дата подачи файла в МЗ на включение в досье")             'DateTime? MohSubmitDate
        AddMapping("8", "MohSubmitNumber", "Порядковый номер подачи файла в МЗ")             'int? MohSubmitNumber
        AddMapping("9", "LinkedFileHash", "Ссылка на уникальный номер MD5LikeHash связанного файла")             'string LinkedFileHash
        AddMapping("10", "FileOperationType", "Указание на тип операции с файлом")             'AddDeleteNone FileOperationType
        AddMapping("11", "DeleteSubmitDate", "дата подачи на замену/удаление в МЗ")             'DateTime? DeleteSubmitDate
        AddMapping("12", "DeleteSubmitNumber", "порядковый номер подачи в которой файл заменен/удален")             'int? DeleteSubmitNumber
        AddMapping("13", "DossierFileId", "уникальный номер файла в досье")             'string DossierFileId
        AddMapping("14", "InclusionDecisionDate", "Дата решения включения файла регулятором")             'DateTime? InclusionDecisionDate
        AddMapping("15", "ExclusionDecisionDate", "Дата решения исключения файла регулятором")             'DateTime? ExclusionDecisionDate
        AddMapping("16", "InclusionDecisionType", "Тип решения включения регулятором")             'int? InclusionDecisionType
        AddMapping("17", "ExclusionDecisionType", "Тип решения исключения файла регулятором")             'int? ExclusionDecisionType
        AddMapping("18", "NodeId", "Уникальный ID Node")
        AddMapping("19", "AttributeType", "Тип аттрибута")
        AddMapping("20", "OriginalSectionName", "Исходное имя раздела без аттрибутов")
        AddMapping("21", "SubmissionProtectType", "Подача ProtectTypeNx")
        AddMapping("22", "ExclusionProtectType", "Замена/Исключение ProtectTypeNx")
        AddMapping("23", "FileType", "filetype только для первого уровня")
        AddMapping("24", "Status", "STATUS")
        AddMapping("25", "SequenceInShow", "Sequence IN NNNN Show")
        AddMapping("26", "SequenceExShow", "Sequence EX NNNN Show")
        AddMapping("27", "PagesCount", "PagesNum")
        AddMapping("28", "FileSize", "FileSize")
        AddMapping("29", "Sha1Hash", "SHA1 HASH")
        AddMapping("30", "Sha256Hash", "SHA256 HASH")
        AddMapping("31", "DigitalSignature", "Legacy-поле ЭЦП")
        AddMapping("32", "Md5Hash", "MD5 HASH нормальный")
        AddMapping("33", "SignatureMd5Hash", "Legacy-поле хеша ЭЦП")
        AddMapping("34", "OriginalFilePath", "путь к файлу изначальный")
        AddMapping("35", "AttributeNm", "Аттрибут NM - разделенный атрибут")
        AddMapping("36", "AttributeMnf", "Аттрибут MNF - разделенный атрибут ManufacturerName")
        AddMapping("37", "DrugProductName", "Аттрибут DrugProductName")
        AddMapping("38", "ActiveSubstanceName", "Аттрибут ActiveSubstanceName")
        AddMapping("39", "AuxiliarySubstanceName", "Аттрибут AuxiliarySubstanceName")
        AddMapping("40", "IndicationText", "Аттрибут IndicationText")
        AddMapping("41", "FileSizeBytes", "Точный размер файла в байтах")

    End Sub

    Private Shared Sub AddMapping(index As String, fieldName As String, comment As String)
        _fieldMappings.Add(index, fieldName)
        _fieldComments.Add(index, comment)
    End Sub

    ''' <summary>
    ''' Returns the field name for a key. For example, "3" gives "FilePath", while an unknown key
    ''' such as "99" comes back as "99" and is not reported as an error.
    ''' </summary>
    Public Shared Function GetFieldName(index As String) As String
        If _fieldMappings.ContainsKey(index) Then
            Return _fieldMappings(index)
        Else
            Return index
        End If
    End Function

    ''' <summary>
    ''' Does the reverse of GetFieldName: "FilePath" gives "3" and "FileName" gives "Text". An
    ''' unknown name is returned as it is, so passing a key such as "3" also returns "3".
    ''' </summary>
    Public Shared Function GetSubItemIndex(fieldName As String) As String
        ' Используем обратный маппинг
        If _reverseFieldMappings.ContainsKey(fieldName) Then
            Return _reverseFieldMappings(fieldName)
        Else
            Return fieldName ' Возвращаем само имя, если не нашли соответствие
        End If
    End Function

    ''' <summary>
    ''' Unlike the two lookups above, this one is strict: a key with no registered description
    ''' raises ArgumentException instead of returning the input.
    ''' </summary>
    Public Shared Function GetFieldComment(index As String) As String
        If _fieldComments.ContainsKey(index) Then
            Return _fieldComments(index)
        Else
            Throw New ArgumentException($"Invalid SubItems index: {index}")
        End If
    End Function

    Public Shared ReadOnly Property FieldMappings As ReadOnlyDictionary(Of String, String)
        Get
            ' Each call makes a new read-only wrapper over the live forward table rather than a
            ' copy, so callers can read the entries but cannot change them.
            Return New ReadOnlyDictionary(Of String, String)(_fieldMappings)
        End Get
    End Property

#End Region

End Class
