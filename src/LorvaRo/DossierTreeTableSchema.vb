Imports System.Globalization

''' <summary>
''' Каноническая схема таблицы дерева досье.
''' Таблица дерева досье — транспортная сериализация DataTable дерева.
''' Внутри строки хранятся технические и семантические атрибуты узла.
''' </summary>
Public NotInheritable Class DossierTreeTableSchema
    Public Const SubItemCount As Integer = 42
    Public Const SectionNameOverrideColumnName As String = "SectionNameOverride"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Column order is positional: 17 fixed columns, then subitems "0" to "41" (subitem i at column
    ''' 17 + i), then the structure columns.
    ''' </summary>
    Public Shared Function CreateBlank() As DataTable
        Dim treeTable As New DataTable

        'Основные поля дерева ------------------------------------------------------------------
        treeTable.Columns.Add("ID")
        treeTable.Columns(0).AutoIncrement = True
        treeTable.Columns.Add("ImageIndex", GetType(Integer))
        treeTable.Columns.Add("SelectedImageIndex", GetType(Integer))
        treeTable.Columns.Add("DossierFileNodeKind", GetType(String))
        treeTable.Columns.Add("DossierFileDiagnosticState", GetType(String))
        treeTable.Columns.Add("Text", GetType(String))
        treeTable.Columns.Add(SectionNameOverrideColumnName, GetType(String))
        treeTable.Columns.Add("MainNodeID", GetType(String))
        treeTable.Columns.Add("CheckBoxEnabled", GetType(Boolean))
        treeTable.Columns.Add("CheckBoxVisible", GetType(Boolean))
        treeTable.Columns.Add("Checked", GetType(Boolean))
        treeTable.Columns.Add("IsExpanded", GetType(Boolean))
        treeTable.Columns.Add("MainDrugRegistrationDocCode", GetType(String))
        treeTable.Columns.Add("MainCountryCode", GetType(String))
        treeTable.Columns.Add("Index", GetType(Integer))
        treeTable.Columns.Add("Level", GetType(Integer))
        treeTable.Columns.Add("MainCTDNum", GetType(String))

        'Subitems со сдвигом на 17 колонок в начале таблицы
        Dim subItemIndex As Integer = 0
        ' The body runs before the test, so with SubItemCount 42 it adds exactly 42 columns.
        Do
            'Последний subitem содержит размер файла в байтах; его тип задаёт DossierFileSizeMetadata.
            Dim subItemColumnType = If(subItemIndex = SubItemCount - 1,
                DossierFileSizeMetadata.StorageDataType,
                GetType(String))
            ' Invariant formatting keeps the column names as plain digits.
            treeTable.Columns.Add(subItemIndex.ToString(CultureInfo.InvariantCulture), subItemColumnType)
            subItemIndex += 1
        Loop While subItemIndex <= SubItemCount - 1

        'Расширяемая техническая область строки. Здесь живут структурные атрибуты узла:
        '- состояние/origin/templateKey виртуального раздела.
        treeTable.Columns.Add("DossierSectionStructureState", GetType(String))
        treeTable.Columns.Add("DossierSectionStructureOrigin", GetType(String))
        treeTable.Columns.Add("DossierSectionTemplateKey", GetType(String))

        Return treeTable
    End Function

End Class
