' Compares an original and a modified tree table by primary key and marks the modified table's
' rows with RowState values so it can serve as a change set. Compare copies columns found only in
' the original into the modified table, clears pending changes, checks the column layouts, then
' flags changed rows as Modified and new ones as Added, and re-inserts rows missing from the
' modified table as Deleted. The modified table is altered in place and is itself the return
' value.
Imports System.Data
Imports System.Collections.Generic

''' <summary>
''' Сравнивает две версии таблиц DataTable и возвращает таблицу с измененными строками
''' </summary>
Friend NotInheritable Class ProjectTreeTableComparer

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Сравнивает две таблицы и возвращает таблицу с измененными строками
    ''' Строки добавляются в тaблицу как измененные (с соответствующим статусом RowState),    
    ''' строки удаленные в измененной таблице (по сравнению с исходной) не удаляются физически,
    ''' а помечаются как удаленные, при этом сохраняются первоначальные значения строки
    ''' </summary>
    ''' <param name="originalTable">Исходная таблица</param>
    ''' <param name="modifiedTable">Измененная таблица</param>
    ''' <param name="primaryKeyField">Имя колонки первичного ключа</param>
    ''' <param name="excludedColumns">Колонки, изменения в которых не считаются изменением строки</param>
    ''' <returns>Таблица с измененными строками</returns>
    Public Shared Function Compare(originalTable As DataTable, modifiedTable As DataTable,
                                   Optional primaryKeyField As String = "",
                                   Optional excludedColumns As String() = Nothing) As DataTable
        ' Runs before the structure check, so columns existing only in the original no longer
        ' cause a mismatch; rows are matched by the fixed column name given here, not by
        ' primaryKeyField.
        MergeMissingColumns("18", modifiedTable, originalTable)

        ' Clearing earlier changes puts every row in Unchanged, which SetModified and SetAdded
        ' below require, so the returned RowState reflects only this comparison.
        originalTable.AcceptChanges()
        modifiedTable.AcceptChanges()

        If Not TablesHaveSameStructure(originalTable, modifiedTable) Then
            Throw New ArgumentException("Таблицы имеют разную структуру")
        End If

        If primaryKeyField <> "" Then
            If Not originalTable.Columns.Contains(primaryKeyField) Then
                Throw New ArgumentException($"Колонка {primaryKeyField} не найдена в таблице")
            End If
            originalTable.PrimaryKey = New DataColumn() {originalTable.Columns(primaryKeyField)}
            modifiedTable.PrimaryKey = New DataColumn() {modifiedTable.Columns(primaryKeyField)}
        End If

        ' With an empty primaryKeyField the key already set on the original table is used, and its
        ' column names are read from modified rows too.
        Dim primaryKeys As DataColumn() = originalTable.PrimaryKey
        If primaryKeys.Length = 0 Then
            Throw New ArgumentException("В таблице не задан первичный ключ")
        End If

        Dim originalRowsByKey As New Dictionary(Of String, DataRow)()
        For Each row As DataRow In originalTable.Rows
            originalRowsByKey.Add(GetPrimaryKeyString(row, primaryKeys), row)
        Next

        For Each row As DataRow In modifiedTable.Rows
            ' Example: original keys 1 and 2, modified keys 2 and 3; row 2 is compared and dropped
            ' from the dictionary, row 3 becomes Added, and key 1 is left for the Deleted pass
            ' below.
            Dim key As String = GetPrimaryKeyString(row, primaryKeys)
            ' Если запись с нужным ключом уже есть в исходной таблице,
            ' сравниваем ее с записью из измененной
            If originalRowsByKey.ContainsKey(key) Then
                ' Если запись отличается, то отмечаем ее в измененной таблице как измененную
                If RowsAreDifferent(originalRowsByKey.Item(key), row, excludedColumns) Then
                    row.AcceptChanges()
                    row.SetModified()
                End If
                ' Удаляем обработанную строку из списка
                originalRowsByKey.Remove(key)
            Else
                row.AcceptChanges()
                row.SetAdded()
            End If

        Next

        ' Keys left in originalRowsByKey exist only in originalTable. They are added back to
        ' modifiedTable as Deleted rows.
        For Each pair As KeyValuePair(Of String, DataRow) In originalRowsByKey
            Dim row2delete As DataRow = modifiedTable.NewRow()
            row2delete.ItemArray = pair.Value.ItemArray
            modifiedTable.Rows.Add(row2delete)
            ' Accepting the new row first makes Delete mark it Deleted with its values kept;
            ' deleting a row still in Added state would remove it from the table entirely.
            row2delete.AcceptChanges()
            row2delete.Delete()
        Next

        Return modifiedTable
    End Function

    Private Shared Sub MergeMissingColumns(primaryKeyField As String, targetTable As DataTable, sourceTable As DataTable)
        If targetTable Is Nothing OrElse sourceTable Is Nothing OrElse String.IsNullOrEmpty(primaryKeyField) Then
            Throw New ArgumentException("Неверные входные параметры")
        End If

        Dim missingColumns As New List(Of DataColumn)()
        For Each column As DataColumn In sourceTable.Columns
            If Not targetTable.Columns.Contains(column.ColumnName) Then
                missingColumns.Add(column)
                targetTable.Columns.Add(New DataColumn(column.ColumnName, column.DataType))
            End If
        Next

        For Each targetRow As DataRow In targetTable.Rows
            ' Single quotes in the key are doubled for the Select filter; when several source rows
            ' match, only the first supplies values, and unmatched target rows keep DBNull in the
            ' new columns.
            Dim matchingSourceRows() As DataRow = sourceTable.Select(String.Format("[{0}] = '{1}'", primaryKeyField, Convert.ToString(targetRow(primaryKeyField)).Replace("'", "''")))
            If matchingSourceRows.Length <> 0 Then
                For Each column As DataColumn In missingColumns
                    targetRow(column.ColumnName) = matchingSourceRows(0)(column.ColumnName)
                Next
            End If
        Next

        ' Shared columns are moved to their source positions so the ordinal comparison lines up;
        ' columns only in the target end up after them.
        Dim i As Integer = 0
        For Each column As DataColumn In sourceTable.Columns
            If targetTable.Columns.Contains(column.ColumnName) Then
                targetTable.Columns(column.ColumnName).SetOrdinal(i)
                i += 1
            End If
        Next
    End Sub

    Private Shared Function TablesHaveSameStructure(first As DataTable, second As DataTable) As Boolean
        If first.Columns.Count <> second.Columns.Count Then Return False

        For i As Integer = 0 To first.Columns.Count - 1
            Dim type1 As Type = first.Columns(i).DataType
            Dim type2 As Type = second.Columns(i).DataType
            If first.Columns(i).ColumnName <> second.Columns(i).ColumnName OrElse
               (type1 IsNot type2 AndAlso Not (IsNumericType(type1) AndAlso IsNumericType(type2))) Then
                Return False
            End If
        Next

        Return True
    End Function


    Private Shared Function IsNumericType(valueType As Type) As Boolean
        ' Boolean is grouped with the integer types, so such columns go through the numeric
        ' comparer rather than Object.Equals.
        Return valueType Is GetType(Integer) OrElse valueType Is GetType(Long) OrElse valueType Is GetType(Short) OrElse
               valueType Is GetType(Boolean) OrElse valueType Is GetType(Byte)
    End Function

    Private Shared Function GetPrimaryKeyString(row As DataRow,
                                    columns As DataColumn()) As String
        ' Key parts are joined with a colon, e.g. values 5 and "A" give "5:A"; a DBNull part
        ' contributes an empty string.
        Return String.Join(":", columns.Select(Function(column) row(column.ColumnName).ToString()))
    End Function

    Private Shared Function RowsAreDifferent(first As DataRow, second As DataRow,
                                             excludedColumns As String()) As Boolean
        For i As Integer = 0 To first.Table.Columns.Count - 1
            Dim columnName As String = first.Table.Columns(i).ColumnName

            ' A change only in excluded columns leaves the row Unchanged.
            If excludedColumns IsNot Nothing AndAlso excludedColumns.Contains(columnName) Then
                Continue For
            End If

            Dim type1 As Type = first.Table.Columns(i).DataType
            Dim type2 As Type = second.Table.Columns(i).DataType

            If IsNumericType(type1) AndAlso IsNumericType(type2) Then
                If Not DossierTableValueComparer.NumericValuesAreEqual(first(i), second(i)) Then
                    Return True
                End If
            ElseIf Not Object.Equals(first(i), second(i)) Then ' Учитываем null-значения
                Return True
            End If
        Next

        Return False
    End Function

End Class
