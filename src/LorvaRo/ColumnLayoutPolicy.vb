Imports System.Globalization

''' <summary>
''' Centralizes column pixel widths, default visibility and order,
''' and stable category routing for the column Setup.
''' </summary>
Public Module ColumnLayoutPolicy

#Region "Public constants"
    ''' <summary>
    ''' Minimum number of pixels accepted for one manageable grid column.
    ''' </summary>
    Public Const MinimumColumnWidth As Integer = 40

    ''' <summary>
    ''' Maximum number of pixels accepted for one manageable grid column.
    ''' </summary>
    Public Const MaximumColumnWidth As Integer = 2000

    ''' <summary>
    ''' Fallback width used when a manageable column has no persisted value.
    ''' </summary>
    Public Const DefaultColumnWidth As Integer = 100

    ''' <summary>
    ''' Stable grid column name of the primary node name.
    ''' </summary>
    Public Const PrimaryNameColumnName As String = "Name"

    ''' <summary>
    ''' Stable layout key of the graphical node icon column.
    ''' </summary>
    Public Const BranchIconLayoutKey As String = "branch.icon"

    ''' <summary>
    ''' Stable layout key of the graphical node status column.
    ''' </summary>
    Public Const BranchStatusLayoutKey As String = "branch.status"

    ''' <summary>
    ''' Stable layout key of the graphical node system code column.
    ''' </summary>
    Public Const BranchSystemCodeLayoutKey As String = "branch.system_code"

    ''' <summary>
    ''' Stable runtime column name of the graphical node icon column.
    ''' </summary>
    Public Const BranchIconGridColumnName As String = "NodeIcon"

    ''' <summary>
    ''' Stable runtime column name of the graphical node status column.
    ''' </summary>
    Public Const BranchStatusGridColumnName As String = "NodeTypeCode"

    ''' <summary>
    ''' Stable runtime column name of the graphical node system code column.
    ''' </summary>
    Public Const BranchSystemCodeGridColumnName As String = "NodeTypeSystemCodeDisplay"
#End Region

#Region "Private fields"
    ''' <summary>
    ''' The array order is the default tree display order. Names not listed are hidden by default
    ''' and sorted after these.
    ''' </summary>
    Private ReadOnly DefaultTreeColumnNames() As String = {
        PrimaryNameColumnName,
        "Code",
        "IN Sequence",
        "EX Sequence",
        "Status info"
    }

    ''' <summary>
    ''' This is the default branch display order. The system code key has a slot here, but
    ''' IsDefaultBranchVisible keeps it hidden.
    ''' </summary>
    Private ReadOnly DefaultBranchColumnNames() As String = {
        BranchIconLayoutKey,
        BranchStatusLayoutKey,
        BranchSystemCodeLayoutKey,
        PrimaryNameColumnName,
        "CTD Num",
        "Code",
        "IN Sequence",
        "EX Sequence",
        "Status info"
    }
#End Region

#Region "Public methods"
    ''' <summary>
    ''' Normalizes one persisted or user-selected column width.
    ''' </summary>
    ''' <param name="width">Candidate width in pixel.</param>
    ''' <param name="fallbackWidth">Non-zero fallback width for compatibility.</param>
    ''' <returns>Width normalized in the safe manageable range.</returns>
    Public Function NormalizeWidth(width As Integer, Optional fallbackWidth As Integer = DefaultColumnWidth) As Integer
        ' The fallback is clamped too, so a zero or out-of-range fallback still yields a width
        ' inside the range.
        Dim normalizedFallback As Integer = Math.Max(MinimumColumnWidth, Math.Min(MaximumColumnWidth, fallbackWidth))

        ' Zero or negative means there is no usable width. For example, width 0 with fallback 10
        ' gives 40.
        If width <= 0 Then
            Return normalizedFallback
        End If

        ' For example, 25 becomes 40 and 3000 becomes 2000.
        Return Math.Max(MinimumColumnWidth, Math.Min(MaximumColumnWidth, width))
    End Function

    ''' <summary>
    ''' Resolves the runtime branch grid column name.
    ''' </summary>
    ''' <param name="columnName">Stable layout key or persisted branch column code.</param>
    ''' <param name="subItemNumber">Sub-item number mapped to the column.</param>
    ''' <returns>Runtime grid column name.</returns>
    Public Function GetBranchGridColumnName(columnName As String,
                                            subItemNumber As Integer) As String
        ' The name column and negative sub-item numbers share one runtime name. Sub-item 7 becomes
        ' "TreeSubItem_7".
        If String.Equals(columnName, PrimaryNameColumnName, StringComparison.OrdinalIgnoreCase) OrElse
           subItemNumber < 0 Then
            Return "TreeSubItem_Name"
        End If

        Return "TreeSubItem_" & subItemNumber.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns the default order for tree columns.
    ''' </summary>
    ''' <param name="columnName">Runtime grid column name.</param>
    ''' <param name="sourceIndex">Natural grid index.</param>
    ''' <returns>Default display order index.</returns>
    Public Function GetDefaultTreeOrder(columnName As String,
                                        sourceIndex As Integer) As Integer
        Dim defaultIndex As Integer = Array.FindIndex(DefaultTreeColumnNames, Function(item) String.Equals(item, columnName, StringComparison.OrdinalIgnoreCase))
        If defaultIndex < 0 Then
            ' Unknown columns sort after every default column, in their natural grid order. A
            ' negative source index counts as 0.
            Return 10000 + Math.Max(sourceIndex, 0)
        End If

        Return defaultIndex
    End Function

    ''' <summary>
    ''' Returns the default order for graphical node columns.
    ''' </summary>
    ''' <param name="layoutKey">Stable graphical node column key.</param>
    ''' <param name="sourceIndex">Natural grid index.</param>
    ''' <returns>Default display order index.</returns>
    Public Function GetDefaultBranchOrder(layoutKey As String,
                                          sourceIndex As Integer) As Integer
        Dim defaultIndex As Integer = Array.FindIndex(DefaultBranchColumnNames, Function(item) String.Equals(item, layoutKey, StringComparison.OrdinalIgnoreCase))
        If defaultIndex < 0 Then
            Return 10000 + Math.Max(sourceIndex, 0)
        End If

        Return defaultIndex
    End Function

    ''' <summary>
    ''' Tells whether a tree column is visible by default.
    ''' </summary>
    ''' <param name="columnName">Runtime grid column name.</param>
    ''' <returns>True when the column must be visible.</returns>
    Public Function IsDefaultTreeVisible(columnName As String) As Boolean
        Return DefaultTreeColumnNames.Any(Function(item) String.Equals(item, columnName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Tells whether a graphical node column is visible by default.
    ''' </summary>
    ''' <param name="layoutKey">Stable graphical node column key.</param>
    ''' <returns>True when the column must be visible.</returns>
    Public Function IsDefaultBranchVisible(layoutKey As String) As Boolean
        ' The system code column keeps its default order slot but starts hidden.
        Return Not String.Equals(layoutKey, BranchSystemCodeLayoutKey, StringComparison.OrdinalIgnoreCase) AndAlso
               DefaultBranchColumnNames.Any(Function(item) String.Equals(item, layoutKey, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Returns the default pixel width for tree columns.
    ''' </summary>
    ''' <param name="columnName">Runtime grid column name.</param>
    ''' <returns>Default pixel width.</returns>
    Public Function GetDefaultTreeWidth(columnName As String) As Integer
        ' Select Case compares strings under the Option Compare setting in force, while the order
        ' and visibility lookups always ignore case.
        Select Case columnName
            Case PrimaryNameColumnName : Return 450
            Case "Code" : Return 50
            Case "IN Sequence", "EX Sequence" : Return MinimumColumnWidth
            Case "Status info" : Return 220
            Case Else : Return DefaultColumnWidth
        End Select
    End Function

    ''' <summary>
    ''' Returns the default pixel width for graphical node columns.
    ''' </summary>
    ''' <param name="layoutKey">Stable graphical node column key.</param>
    ''' <returns>Default pixel width.</returns>
    Public Function GetDefaultBranchWidth(layoutKey As String) As Integer
        Select Case layoutKey
            Case BranchIconLayoutKey : Return MinimumColumnWidth
            Case BranchStatusLayoutKey : Return 210
            Case BranchSystemCodeLayoutKey : Return 110
            Case PrimaryNameColumnName : Return 450
            Case "CTD Num", "Code" : Return 140
            Case "IN Sequence", "EX Sequence" : Return 60
            Case "Status info" : Return 500
            Case Else : Return DefaultColumnWidth
        End Select
    End Function

    ''' <summary>
    ''' Resolves the stable resource key of a Setup category.
    ''' </summary>
    ''' <param name="subItemNumber">Sub-item number.</param>
    ''' <param name="isSpecialBranchColumn">True when the column key is not a schema sub-item number.</param>
    ''' <returns>Resource key of the category.</returns>
    Public Function GetCategoryKey(subItemNumber As Integer,
                                   Optional isSpecialBranchColumn As Boolean = False) As String
        ' A special branch column always goes to main, whatever sub-item number is passed.
        If isSpecialBranchColumn Then
            Return "columns_setup.category.main"
        End If

        Select Case subItemNumber
            Case -1, 0, 1, 2, 3, 5, 23, 24, 27, 28, 41
                Return "columns_setup.category.main"
            Case 7, 8, 10, 11, 12, 14, 15, 16, 17, 21, 22, 25, 26
                Return "columns_setup.category.lifecycle"
            Case 9, 13, 18, 44
                Return "columns_setup.category.identifiers"
            Case 6, 19, 20, 35, 36, 37, 38, 39, 40
                Return "columns_setup.category.attributes"
            Case 4, 29, 30, 31, 32, 33
                Return "columns_setup.category.hashes"
            ' Any number not listed, including negatives other than -1, lands in technical.
            Case Else
                Return "columns_setup.category.technical"
        End Select
    End Function

    ''' <summary>
    ''' Builds the Setup order list while keeping invisible columns stable.
    ''' </summary>
    ''' <param name="allKeys">All manageable column keys.</param>
    ''' <param name="liveVisibleKeys">Visible keys in current UI order.</param>
    ''' <param name="storedOrders">Stored order values by column key.</param>
    ''' <returns>Logical order used by the list and the apply operation.</returns>
    Public Function MergeOrder(allKeys As IEnumerable(Of String),
                               liveVisibleKeys As IEnumerable(Of String),
                               storedOrders As IDictionary(Of String, Integer)) As List(Of String)
        ' Blank keys are dropped. Keys differing only in case are kept once, with the first
        ' spelling.
        Dim distinctKeys As List(Of String) = If(allKeys, Enumerable.Empty(Of String)()).
            Where(Function(key) Not String.IsNullOrWhiteSpace(key)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        ' Keys with a stored order sort by it. Keys without one go last, and ties keep their
        ' position in allKeys.
        Dim orderedKeys As List(Of String) = distinctKeys.
            OrderBy(Function(key)
                        If storedOrders Is Nothing Then
                            Return Integer.MaxValue
                        End If

                        Dim storedOrder As Integer = 0
                        Return If(storedOrders.TryGetValue(key, storedOrder), storedOrder, Integer.MaxValue)
                    End Function).
            ThenBy(Function(key) distinctKeys.FindIndex(Function(candidate) String.Equals(candidate, key, StringComparison.OrdinalIgnoreCase))).
            ToList()
        ' Live keys missing from allKeys are ignored, so the result never gains keys.
        Dim visibleKeys As List(Of String) = If(liveVisibleKeys, Enumerable.Empty(Of String)()).
            Where(Function(key) orderedKeys.Any(Function(candidate) String.Equals(candidate, key, StringComparison.OrdinalIgnoreCase))).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()

        ' With no visible keys, the stored order is returned unchanged.
        If visibleKeys.Count = 0 Then
            Return orderedKeys
        End If

        ' Only positions held by visible keys get rewritten. Hidden keys stay where the stored
        ' order put them.
        Dim visibleSlotIndexes As New List(Of Integer)()
        For index As Integer = 0 To orderedKeys.Count - 1
            Dim currentKey As String = orderedKeys(index)
            If visibleKeys.Any(Function(key) String.Equals(key, currentKey, StringComparison.OrdinalIgnoreCase)) Then
                visibleSlotIndexes.Add(index)
            End If
        Next

        ' Both lists are distinct subsets of the same keys, so the counts match. Math.Min only
        ' bounds the loop.
        Dim replacementCount As Integer = Math.Min(visibleSlotIndexes.Count, visibleKeys.Count)
        For index As Integer = 0 To replacementCount - 1
            ' Visible keys fill those slots in live UI order, using the live spelling. Stored
            ' A,B,C,D with live order D,B gives A,D,C,B.
            orderedKeys(visibleSlotIndexes(index)) = visibleKeys(index)
        Next

        Return orderedKeys
    End Function
#End Region

End Module
