''' <summary>
''' Минимальная фактическая запись раздела для расчёта обозначений и папок без загрузки
''' полного дерева.
''' </summary>
Public NotInheritable Class DossierSectionDataRecord
    ''' <summary>
    ''' Every property defaults to an empty string instead of Nothing, so readers can trim and
    ''' compare without null checks.
    ''' </summary>
    Public Property NodeId As String = String.Empty
    Public Property BaseName As String = String.Empty
    Public Property NameOverride As String = String.Empty
    Public Property SectionNumber As String = String.Empty
    Public Property EaesDocCode As String = String.Empty
    Public Property EaesFolderName As String = String.Empty
    Public Property RegionalCountryCode As String = String.Empty
End Class
